' Ships or voids one batch shipment row through a shipping engine web service and records the
' outcome in the batch shipments tables. processUPSRequest looks up the row's dimensions and item
' lines, then builds a nested SOAP request: engine settings, a packing slip and a UPS
' ShipmentRequest. It posts the request and either stores the reply's first Error text on the row,
' or, through ReadShipment and SaveShipmentData, marks the row Shipped and saves a SaveShipment
' record. voidShipment_SOAP chains VoidRequest, PostRequest and RecordVoid, and RecordVoid writes
' through UpdateShipmentRow. Both paths read their inputs from public fields that the caller sets
' beforehand, chiefly d, account and IsSupplier, with s, plant, SHIPDATE and SHIPTIME for a ship
' and TrackingNo and shippingurl for a void.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Xml
''' <summary>
''' Inputs and intermediate results live in instance fields rather than parameters, so one instance
''' works on one row at a time; strTrackNums and objSaveShipment are overwritten by each successful
''' shipment.
''' </summary>
Public Class UPS_Process
    Public printstr As String
    Public acsxml As String
    Public shipxml As String
    Public upsfreight As String

    ''' <summary>
    ''' The current batch shipment row, read by column name in the ship request, both UPDATE
    ''' statements, SaveShipmentData, voidShipment_SOAP and UpdateShipmentRow; a column missing from
    ''' the row throws at the point of use, which processUPSRequest swallows and the void path logs.
    ''' </summary>
    Public d As DataRow
    ''' <summary>
    ''' Read once, for SERVICE_LEVEL_CODE, which becomes the UPS Service code in the ship request;
    ''' the text stored on the row and in SaveShipment comes from the service field instead.
    ''' </summary>
    Public s As DataRow
    ''' <summary>
    ''' Only used to build the file name of the request copy in processUPSRequest.
    ''' </summary>
    Public xcount As String = ""
    ''' <summary>
    ''' Incremented after the outer Try of processUPSRequest, so each call adds one whether the
    ''' shipment succeeded, came back with an Error element or threw.
    ''' </summary>
    Public responsecount As Integer = 0
    Dim labelpath As String = "C:\ShippingEngine\Labels\"
    ''' <summary>
    ''' Used by PostRequest and therefore by the void path; processUPSRequest posts to its own fixed
    ''' address and does not read this field.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Used by UpdateShipmentRow and handed on to SaveShipment; the lookups and status updates
    ''' inside processUPSRequest open xCarrierConnectionString instead.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' plant.company names the company on the packing slip and bill-to, and becomes the ship-from
    ''' and shipper company in SaveShipment; account supplies the URL, user id, password and account
    ''' number placed in every request.
    ''' </summary>
    Public plant As New PLANTADDRESS
    Public account As New Accounts
    Public ubatchid As String = ""
    Public uPLANTID As String = ""
    ''' <summary>
    ''' Copied into SaveShipment.CARRIER_ID only; the request XML always names the carrier as UPS.
    ''' </summary>
    Public CARRIER_ID As String = ""
    ''' <summary>
    ''' Compared as IsSupplier.ToUpper = "TRUE", so "true" or "True" selects the supplier table,
    ''' supplier slip fields and package references; any other text selects the standard ones, and
    ''' Nothing would throw at the first comparison.
    ''' </summary>
    Public IsSupplier As String = ""
    Public SUPPLIER_PLANTID As String = ""
    ''' <summary>
    ''' Stored as the service column and as SERVICE_LEVEL_NAME; a Nothing value is replaced by an
    ''' empty string in the UPDATE parameters.
    ''' </summary>
    Public service As String = ""
    ''' <summary>
    ''' SHIPDATE and SHIPTIME are joined with one space into SHIPDATETIME and EXPECTEDDT in the
    ''' packing slip and into SaveShipment.SHIP_DATE; they enter the XML without escaping.
    ''' </summary>
    Public SHIPDATE As String = ""
    Public SHIPTIME As String = ""
    ''' <summary>
    ''' The shipment that VoidRequest asks UPS to void and that the void log lines print; the ship
    ''' path neither sets nor reads it.
    ''' </summary>
    Public TrackingNo As String = ""
    ''' <summary>
    ''' Written by ReadShipment and read by SaveShipmentData, so ReadShipment has to run first on
    ''' the same instance for TRACKINGNUMS to hold the current reply's numbers.
    ''' </summary>
    Private strTrackNums As String = String.Empty
    ''' <summary>
    ''' SaveShipmentData starts a new SaveShipment for each save, so assignments skipped for DBNull
    ''' columns leave the empty default, not an earlier row's value.
    ''' </summary>
    Dim objSaveShipment As New SaveShipment


    ''' <summary>
    ''' Ships the row in d and records the result, returning nothing: every failure is absorbed, so
    ''' the outcome shows only in the batch table, SaveShipment and the console. Lookup failures
    ''' leave defaults, a WebException is logged, anything else ends in the silent outer catch, and
    ''' responsecount still rises in every case.
    ''' </summary>
    Public Sub processUPSRequest()
        Try

            Dim sqlstr As String = ""
            Dim strRequest As String = ""
            ' These keep their defaults unless the row's DIMENSIONS value matches a
            ' XCARRIER_DIMENSION row, and only the first matching row is read.
            Dim totalweight As String = "1.0"
            Dim length As String = ""
            Dim width As String = ""
            Dim height As String = ""
            Dim thirdparty As String = String.Empty

            Dim nestedqrystr As String

            Using sqlconn As New SqlClient.SqlConnection(xCarrierConnectionString)
                Try
                    Dim dimensionqrystring As String = "select * from XCARRIER_DIMENSION where [DIMENSION_Value]=@DIMENSION"
                    Console.WriteLine()
                    Dim dimensionsda As New SqlClient.SqlDataAdapter(dimensionqrystring, sqlconn)
                    dimensionsda.SelectCommand.Parameters.AddWithValue("@DIMENSION", d("DIMENSIONS").ToString())
                    Dim dimensionds As New DataSet
                    dimensionsda.Fill(dimensionds)
                    If dimensionds.Tables(0).Rows.Count > 0 Then
                        Try
                            ' A DBNull TOTALWEIGHT throws on this assignment and leaves "1.0"; a
                            ' non-numeric text is assigned and then FormatNumber throws, so the
                            ' raw text stays; 12.5 becomes "12.50".
                            totalweight = d("TOTALWEIGHT")
                            totalweight = FormatNumber(totalweight, 2)
                        Catch ex As Exception

                        End Try

                        Try
                            ' CType to Integer rounds, so a stored 12.6 gives "13"; the three
                            ' conversions run in turn, so a failure on WIDTH keeps LENGTH but
                            ' leaves WIDTH and HEIGHT empty.
                            length = CType(dimensionds.Tables(0).Rows(0)("LENGTH"), Integer)
                            width = CType(dimensionds.Tables(0).Rows(0)("WIDTH"), Integer)
                            height = CType(dimensionds.Tables(0).Rows(0)("HEIGHT"), Integer)
                        Catch ex As Exception

                        End Try

                    End If
                Catch ex As Exception

                End Try
            End Using

            ' Declared outside the Using so the rows outlive the connection; when the query fails
            ' the DataSet stays without any table, which the PACKAGES block below depends on.
            Dim nestedds As New DataSet
            Using nestedconn As New SqlClient.SqlConnection(xCarrierConnectionString)
                Try
                    ' Reads the supplier batch table whatever IsSupplier holds; each line sharing
                    ' the row's ScannedBatchID and REQUESTNO becomes one ITEMS entry in the
                    ' packing slip.
                    nestedqrystr = "SELECT MATERIALID,DESCRIPTION,QTY,NETPRICE,INVOICEAMOUNTTAX FROM XCARRIER_SUPPLIER_BATCH_SHIPMENTS WHERE ScannedBatchID=@ScannedBatchID AND REQUESTNO=@REQUESTNO"

                    Console.WriteLine()
                    Dim nestedda As New SqlClient.SqlDataAdapter(nestedqrystr, nestedconn)
                    nestedda.SelectCommand.Parameters.AddWithValue("@ScannedBatchID", d("ScannedBatchID").ToString())
                    nestedda.SelectCommand.Parameters.AddWithValue("@REQUESTNO", d("REQUESTNO").ToString())
                    nestedda.Fill(nestedds)
                Catch ex As Exception

                End Try
            End Using
            Console.WriteLine("Came for carrier request at ID " + d("ID").ToString() + " and delivery number " + d("REQUESTNO").ToString())
            ' The outer envelope is the engine's processRequest call. strContents1 carries a whole
            ' second envelope as child XML, not as escaped text: a PWC block of engine settings
            ' with the packing slip, then the UPS security Header and the ShipmentRequest Body.
            strRequest = "<soap:Envelope xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">"
            strRequest += "<soap:Body><processRequest xmlns=""processRequest"">"
            strRequest += "<strContents1><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v1=""http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0"" xmlns:v11=""http://www.ups.com/XMLSchema/XOLTWS/Ship/v1.0"" xmlns:v12=""http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0"" xmlns:v13=""http://www.ups.com/XMLSchema/XOLTWS/IF/v1.0"">"
            strRequest += "<PWC>"
            strRequest += "<OriginalResponseRequired>1</OriginalResponseRequired>"
            strRequest += "<PrinterID></PrinterID>"
            ' Values from d, plant and account go through XmlText so that characters such as & and
            ' < cannot break the nested XML; the fixed tags, SHIPDATE, SHIPTIME and the UPS
            ' account number are appended as they are.
            strRequest += "<URL>" + XmlText(account.UPSURL) + "</URL>"
            strRequest += "<ProxyAddress></ProxyAddress>"
            strRequest += "<PortNo></PortNo>"
            strRequest += "<NetWorkID></NetWorkID>"
            strRequest += "<NetWorkPassword></NetWorkPassword>"
            strRequest += "<VersionID></VersionID>"
            strRequest += "<PrintCommercialInvoice></PrintCommercialInvoice>"
            strRequest += "<ECSReports>"
            strRequest += "<PackingSlipReport>"
            strRequest += "<PACKINGSLIP_REQUEST>"
            strRequest &= "<PACKINGSLIPLOGOTYPE>" & XmlText(d("SHIPFROMCOMPANY")) & "</PACKINGSLIPLOGOTYPE>"
            strRequest += "<TNAME>PACKINGSLIP1</TNAME>"
            ' Supplier rows fill the slip's image type, batch, supplier and date tags from d;
            ' other rows send the same tags empty, so both shapes carry the same elements in the
            ' same order.
            If IsSupplier.ToUpper = "TRUE" Then
                strRequest &= "<PACKINGSLIPIMAGETYPE>" & XmlText(d("PACKINGSLIPTYPE")) & "</PACKINGSLIPIMAGETYPE>"
                strRequest &= "<BATCHID>" & XmlText(d("SCANNEDBATCHID")) & "</BATCHID>"
                strRequest &= "<SUPPLIER_ID>" & XmlText(d("SUPPLIER_ID")) & "</SUPPLIER_ID>"
                strRequest &= "<EXPECTED_DATE>" & XmlText(d("EXPECTED_DELIVERY_DATE")) & "</EXPECTED_DATE>"
                strRequest &= "<ORDER_DATE>" & XmlText(d("ORDER_DATE")) & "</ORDER_DATE>"
            Else
                strRequest += "<PACKINGSLIPIMAGETYPE></PACKINGSLIPIMAGETYPE>"
                strRequest += "<SUPPLIER_ID></SUPPLIER_ID>"
                strRequest += "<BATCHID></BATCHID>"
                strRequest += "<EXPECTED_DATE></EXPECTED_DATE>"
                strRequest += "<ORDER_DATE></ORDER_DATE>"
            End If
            strRequest += "<LOCATIONID></LOCATIONID>"
            strRequest += "<FORMID>REGULAR</FORMID>"
            ' The slip's ship-from company is plant.company with " Inc" appended, while the UPS
            ' Shipper and ShipFrom names further down use the row's SHIPFROMCOMPANY.
            strRequest += "<SHIPFROMCOMPANY>" + XmlText(plant.company) + " Inc</SHIPFROMCOMPANY>"
            strRequest &= "<SHIPFROMCONTACT>" & XmlText(d("SHIPFROMCONTACT")) & "</SHIPFROMCONTACT>"
            strRequest &= "<SHIPFROMADDRESS1>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</SHIPFROMADDRESS1>"
            strRequest &= "<SHIPFROMADDRESS2>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</SHIPFROMADDRESS2>"
            strRequest += "<SHIPFROMADDRESS3></SHIPFROMADDRESS3>"
            strRequest &= "<SHIPFROMCITY>" & XmlText(d("SHIPFROMCITY")) & "</SHIPFROMCITY>"
            strRequest &= "<SHIPFROMSTATE>" & XmlText(d("SHIPFROMSTATE")) & "</SHIPFROMSTATE>"
            strRequest &= "<SHIPFROMCOUNTRY>" & XmlText(d("SHIPFROMCOUNTRY")) & "</SHIPFROMCOUNTRY>"
            strRequest &= "<SHIPFROMZIP>" & XmlText(d("SHIPFROMZIPCODE")) & "</SHIPFROMZIP>"
            strRequest &= "<SHIPFROMPHONE>" & XmlText(d("SHIPFROMPHONE")) & "</SHIPFROMPHONE>"
            strRequest &= "<SHIPTOCOMPANY>" & XmlText(d("SHIPTOCOMPANY")) & "</SHIPTOCOMPANY>"
            strRequest &= "<SHIPTOCONTACT>" & XmlText(d("SHIPTOCONTACT")) & "</SHIPTOCONTACT>"
            strRequest &= "<SHIPTOADDRESS1>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</SHIPTOADDRESS1>"
            strRequest &= "<SHIPTOADDRESS2>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</SHIPTOADDRESS2>"
            strRequest += "<SHIPTOADDRESS3></SHIPTOADDRESS3>"
            strRequest &= "<SHIPTOCITY>" & XmlText(d("SHIPTOCITY")) & "</SHIPTOCITY>"
            strRequest &= "<SHIPTOSTATE>" & XmlText(d("SHIPTOSTATE")) & "</SHIPTOSTATE>"
            strRequest &= "<SHIPTOCOUNTRY>" & XmlText(d("SHIPTOCOUNTRY")) & "</SHIPTOCOUNTRY>"
            strRequest &= "<SHIPTOZIP>" & XmlText(d("SHIPTOZIPCODE")) & "</SHIPTOZIP>"
            strRequest &= "<SHIPTOPHONE>" & XmlText(d("SHIPTOPHONE")) & "</SHIPTOPHONE>"
            strRequest += "<Logo1>xCarrier.jpg</Logo1>"
            strRequest += "<Logo2></Logo2>"
            ' Bill-to repeats the row's ship-from contact, address and phone, with plant.company
            ' as the company name.
            strRequest += "<BILLTOCOMPANY>" + XmlText(plant.company) + "</BILLTOCOMPANY>"
            strRequest &= "<BILLTOCONTACT>" & XmlText(d("SHIPFROMCONTACT")) & "</BILLTOCONTACT>"
            strRequest &= "<BILLTOADDRESS1>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</BILLTOADDRESS1>"
            strRequest &= "<BILLTOADDRESS2>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</BILLTOADDRESS2>"
            strRequest += "<BILLTOADDRESS3></BILLTOADDRESS3>"
            strRequest &= "<BILLTOCITY>" & XmlText(d("SHIPFROMCITY")) & "</BILLTOCITY>"
            strRequest &= "<BILLTOSTATE>" & XmlText(d("SHIPFROMSTATE")) & "</BILLTOSTATE>"
            strRequest &= "<BILLTOCOUNTRY>" & XmlText(d("SHIPFROMCOUNTRY")) & "</BILLTOCOUNTRY>"
            strRequest &= "<BILLTOZIP>" & XmlText(d("SHIPFROMZIPCODE")) & "</BILLTOZIP>"
            strRequest &= "<BILLTOPHONE>" & XmlText(d("SHIPFROMPHONE")) & "</BILLTOPHONE>"
            strRequest += "<SHIPDATETIME>" + SHIPDATE + " " + SHIPTIME + "</SHIPDATETIME>"
            strRequest += "<EXPECTEDDT>" + SHIPDATE + " " + SHIPTIME + "</EXPECTEDDT>"
            ' REQUESTNO fills both DELIVERYNO and PONO on the slip.
            strRequest &= "<DELIVERYNO>" & XmlText(d("REQUESTNO")) & "</DELIVERYNO>"
            strRequest &= "<PONO>" & XmlText(d("REQUESTNO")) & "</PONO>"
            strRequest += "<INVOICENO></INVOICENO>"
            If IsSupplier.ToUpper = "TRUE" Then
                strRequest &= "<SALESORDERNUMBER>" & XmlText(d("SALESORDER_NO")) & "</SALESORDERNUMBER>"
            Else
                strRequest += "<SALESORDERNUMBER></SALESORDERNUMBER>"
            End If

            strRequest += "<CUSTOMERID>Process</CUSTOMERID>"
            strRequest += "<SHIPVIACODE></SHIPVIACODE>"
            strRequest += "<CUSTOMERNO></CUSTOMERNO>"
            strRequest += "<PICKLIST></PICKLIST>"
            strRequest += "<PAYMENTTYPE>Sender</PAYMENTTYPE>"
            strRequest += "<CARRIER>UPS</CARRIER>"
            strRequest += "<SERVICE>UPS Ground</SERVICE>"
            strRequest += "<TRACKINGNO></TRACKINGNO>"
            strRequest += "<SHIPPEDBY>QuabeNix</SHIPPEDBY>"
            ' Package and quantity totals both use QTY, matching the one-package-per-unit loop
            ' below.
            strRequest &= "<TOTALPACKAGES>" & XmlText(d("QTY")) & "</TOTALPACKAGES>"
            strRequest &= "<TOTALQUANTITY>" & XmlText(d("QTY")) & "</TOTALQUANTITY>"
            strRequest += "<PACKAGETYPE>02</PACKAGETYPE>"
            strRequest += "<SPECIALSERVICES></SPECIALSERVICES>"
            strRequest &= "<PACKINGLISTNOTES>" & XmlText(d("NOTESORREASON")) & "</PACKINGLISTNOTES>"
            strRequest += "<RECEIVEDBY>ABC Logistics</RECEIVEDBY>"
            strRequest &= "<CUSTOMERNAME>" & XmlText(d("CUSTOMERNAME")) & "</CUSTOMERNAME>"
            strRequest &= "<PRODUCTNO>" & XmlText(d("MATERIALID")) & "</PRODUCTNO>"
            ' Filled from the item lines read earlier; with no item rows the element is sent
            ' empty.
            strRequest += "<PACKAGES>"

            Try
                ' If the item query failed, nestedds has no table and Tables(0) throws. The catch
                ' below then leaves PACKAGES empty, but the request is still sent.
                If nestedds.Tables(0).Rows.Count > 0 Then
                    For p As Integer = 0 To nestedds.Tables(0).Rows.Count - 1
                        strRequest += "<ITEMS>"
                        ' SNO counts from 1 in query order, so three item rows are numbered 1, 2
                        ' and 3.
                        strRequest &= "<SNO>" & (p + 1) & "</SNO>"
                        strRequest &= "<PRODUCTNO>" & XmlText(nestedds.Tables(0).Rows(p)("MATERIALID")) & "</PRODUCTNO>"
                        strRequest &= "<DESCRIPTION>" & XmlText(nestedds.Tables(0).Rows(p)("DESCRIPTION")) & "</DESCRIPTION>"
                        strRequest &= "<QUANTITY>" & XmlText(nestedds.Tables(0).Rows(p)("QTY")) & "</QUANTITY>"
                        strRequest += "<QTYPICKED></QTYPICKED>"
                        strRequest += "<QTYBO></QTYBO>"
                        strRequest &= "<NETPRICE>" & XmlText(nestedds.Tables(0).Rows(p)("NETPRICE")) & "</NETPRICE>"
                        strRequest &= "<INVOICEAMOUNTTAX>" & XmlText(nestedds.Tables(0).Rows(p)("INVOICEAMOUNTTAX")) & "</INVOICEAMOUNTTAX>"
                        strRequest += "</ITEMS>"
                    Next
                End If
            Catch ex As Exception

            End Try
            strRequest += "</PACKAGES>"
            strRequest += "</PACKINGSLIP_REQUEST>"
            strRequest += "</PackingSlipReport>"
            strRequest += "</ECSReports>"
            strRequest += "</PWC>"

            ' The credentials in this Header come from account on every call; the password's
            ' escaped form is what the masking Replace before the disk write looks for.
            strRequest += "<soapenv:Header>"
            strRequest += "<v1:UPSSecurity>"
            strRequest += "<v1:UsernameToken>"
            strRequest += "<v1:Username>" + XmlText(account.UPSUserid) + "</v1:Username>"
            strRequest += "<v1:Password>" + XmlText(account.UPSPassword) + "</v1:Password>"
            strRequest += "</v1:UsernameToken>"
            strRequest += "<v1:ServiceAccessToken>"
            strRequest += "<v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber>"
            strRequest += "</v1:ServiceAccessToken>"
            strRequest += "</v1:UPSSecurity>"
            strRequest += "</soapenv:Header>"

            strRequest += "<soapenv:Body>"
            strRequest += "<v11:ShipmentRequest>"
            strRequest += "<v12:Request>"
            strRequest += "<v12:RequestOption>nonvalidate</v12:RequestOption>"
            strRequest += "</v12:Request>"
            strRequest += "<v11:Shipment>"
            strRequest &= "<v11:Description>" & XmlText(d("DESCRIPTION")) & "</v11:Description>"
            strRequest += "<v11:Shipper>"
            strRequest &= "<v11:Name>" & XmlText(d("SHIPFROMCOMPANY")) & "</v11:Name>"
            strRequest &= "<v11:AttentionName>" & XmlText(d("SHIPFROMCONTACT")) & "</v11:AttentionName>"
            strRequest += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            strRequest += "<v11:Phone>"
            strRequest &= "<v11:Number>" & XmlText(d("SHIPFROMPHONE")) & "</v11:Number>"
            strRequest += "<v11:Extension></v11:Extension>"
            strRequest += "</v11:Phone>"
            ' account.UPSAccount is inserted without XmlText here and in BillShipper below, unlike
            ' the other account values.
            strRequest += "<v11:ShipperNumber>" + account.UPSAccount + "</v11:ShipperNumber>"
            strRequest += "<v11:FaxNumber></v11:FaxNumber>"
            strRequest += "<v11:EMailAddress>info@quabenix.example</v11:EMailAddress>"
            strRequest += "<v11:Address>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</v11:AddressLine>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</v11:AddressLine>"
            strRequest += "<v11:AddressLine></v11:AddressLine>"
            strRequest &= "<v11:City>" & XmlText(d("SHIPFROMCITY")) & "</v11:City>"
            strRequest &= "<v11:StateProvinceCode>" & XmlText(d("SHIPFROMSTATE")) & "</v11:StateProvinceCode>"
            strRequest &= "<v11:PostalCode>" & XmlText(d("SHIPFROMZIPCODE")) & "</v11:PostalCode>"
            strRequest &= "<v11:CountryCode>" & XmlText(d("SHIPFROMCOUNTRY")) & "</v11:CountryCode>"
            strRequest += "</v11:Address></v11:Shipper>"

            strRequest += "<v11:ShipTo>"
            ' Supplier rows put item, batch and contact into the ShipTo name, e.g. MATERIALID M1,
            ' batch B2 and contact X give " ITEM: M1 BATCH: B2 X", and move the company into
            ' AttentionName with a trailing space. The same text later forms part of tname.
            If IsSupplier.ToUpper = "TRUE" Then
                thirdparty = " ITEM: " & d("MATERIALID") & " BATCH: " & d("SCANNEDBATCHID") & " " & d("SHIPTOCONTACT")

                ' A 35-character text is kept whole, while a 36-character one is cut to its first
                ' 34 characters.
                If thirdparty.Length > 35 Then
                    thirdparty = thirdparty.Substring(0, 34)
                End If

                strRequest += "<v11:Name>" + XmlText(thirdparty) + "</v11:Name>"
                strRequest &= "<v11:AttentionName>" & XmlText(d("SHIPTOCOMPANY")) & " </v11:AttentionName>"
            Else
                strRequest &= "<v11:Name>" & XmlText(d("SHIPTOCOMPANY")) & "</v11:Name>"
                strRequest &= "<v11:AttentionName>" & XmlText(d("SHIPTOCONTACT")) & "</v11:AttentionName>"
            End If

            strRequest += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            strRequest &= "<v11:Phone><v11:Number>" & XmlText(d("SHIPTOPHONE")) & "</v11:Number>"
            strRequest += "<v11:Extension></v11:Extension>"
            strRequest += "</v11:Phone>"
            strRequest += "<v11:FaxNumber>"
            strRequest += "</v11:FaxNumber>"
            strRequest += "<v11:EMailAddress>shipper@process.example</v11:EMailAddress>"
            strRequest += "<v11:Address>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE1")) & "</v11:AddressLine>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPTOADDRESSLINE2")) & "</v11:AddressLine>"
            strRequest += "<v11:AddressLine></v11:AddressLine>"
            strRequest &= "<v11:City>" & XmlText(d("SHIPTOCITY")) & "</v11:City>"
            strRequest &= "<v11:StateProvinceCode>" & XmlText(d("SHIPTOSTATE")) & "</v11:StateProvinceCode>"
            strRequest &= "<v11:PostalCode>" & XmlText(d("SHIPTOZIPCODE")) & "</v11:PostalCode>"
            strRequest &= "<v11:CountryCode>" & XmlText(d("SHIPTOCOUNTRY")) & "</v11:CountryCode>"
            strRequest += "</v11:Address>"
            strRequest += "</v11:ShipTo>"

            strRequest += "<v11:ShipFrom>"
            strRequest &= "<v11:Name>" & XmlText(d("SHIPFROMCOMPANY")) & "</v11:Name>"
            strRequest &= "<v11:AttentionName>" & XmlText(d("SHIPFROMCONTACT")) & "</v11:AttentionName>"
            strRequest += "<v11:TaxIdentificationNumber></v11:TaxIdentificationNumber>"
            strRequest &= "<v11:Phone><v11:Number>" & XmlText(d("SHIPFROMPHONE")) & "</v11:Number>"
            strRequest += "<v11:Extension></v11:Extension>"
            strRequest += "</v11:Phone>"
            strRequest += "<v11:FaxNumber>"
            strRequest += "</v11:FaxNumber>"
            strRequest += "<v11:Address>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE1")) & "</v11:AddressLine>"
            strRequest &= "<v11:AddressLine>" & XmlText(d("SHIPFROMADDRESSLINE2")) & "</v11:AddressLine>"
            strRequest &= "<v11:City>" & XmlText(d("SHIPFROMCITY")) & "</v11:City>"
            strRequest &= "<v11:StateProvinceCode>" & XmlText(d("SHIPFROMSTATE")) & "</v11:StateProvinceCode>"
            strRequest &= "<v11:PostalCode>" & XmlText(d("SHIPFROMZIPCODE")) & "</v11:PostalCode>"
            strRequest &= "<v11:CountryCode>" & XmlText(d("SHIPFROMCOUNTRY")) & "</v11:CountryCode>"
            strRequest += "</v11:Address>"
            strRequest += "</v11:ShipFrom>"

            strRequest += "<v11:PaymentInformation>"
            strRequest += "<v11:ShipmentCharge>"
            ' BillShipper charges the shipment to account.UPSAccount, the same account given as
            ' ShipperNumber.
            strRequest += "<v11:Type>01</v11:Type>"
            strRequest += "<v11:BillShipper>"
            strRequest += "<v11:AccountNumber>" + account.UPSAccount + "</v11:AccountNumber>"
            strRequest += "</v11:BillShipper>"
            strRequest += "</v11:ShipmentCharge>"
            strRequest += "</v11:PaymentInformation>"
            strRequest += "<v11:ShipmentRatingOptions>"
            strRequest += "<v11:NegotiatedRatesIndicator>"
            strRequest += "</v11:NegotiatedRatesIndicator>"
            strRequest += "</v11:ShipmentRatingOptions>"
            strRequest += "<v11:Service>"
            ' The only value taken from s; a DBNull code is sent as an empty Code element.
            strRequest &= "<v11:Code>" & XmlText(s("SERVICE_LEVEL_CODE")) & "</v11:Code>"
            strRequest += "</v11:Service>"
            strRequest += "<v11:ShipmentServiceOptions>"
            strRequest += "</v11:ShipmentServiceOptions>"
            ' One Package per unit of QTY, each carrying the row's full WEIGHT and DESCRIPTION:
            ' QTY 3 with WEIGHT 10 gives three packages of 10 LBS. QTY 0 sends no Package; a
            ' DBNull or non-numeric QTY throws here, the outer Try swallows it and nothing is
            ' posted.
            For bi As Integer = 0 To Convert.ToInt32(d("QTY")) - 1
                strRequest += "<v11:Package>"
                strRequest &= "<v11:Description>" & XmlText(d("DESCRIPTION")) & "</v11:Description>"
                strRequest += "<v11:Packaging>"
                strRequest += "<v11:Code>02</v11:Code>"
                strRequest += "</v11:Packaging><v11:PackageWeight>"
                strRequest += "<v11:UnitOfMeasurement>"
                strRequest += "<v11:Code>LBS</v11:Code>"
                strRequest += "</v11:UnitOfMeasurement>"
                strRequest &= "<v11:Weight>" & XmlText(d("WEIGHT")) & "</v11:Weight>"
                strRequest += "</v11:PackageWeight>"

                ' Supplier rows tag every package with two references, REQUESTNO and
                ' SALESORDER_NO; other rows send none.
                If IsSupplier.ToUpper = "TRUE" Then
                    strRequest += "<v11:ReferenceNumber>"
                    strRequest += "<v11:Code>03</v11:Code>"
                    strRequest &= "<v11:Value>" & XmlText(d("REQUESTNO")) & "</v11:Value>"
                    strRequest += "</v11:ReferenceNumber>"

                    strRequest += "<v11:ReferenceNumber>"
                    strRequest += "<v11:Code>04</v11:Code>"
                    strRequest &= "<v11:Value>" & XmlText(d("SALESORDER_NO")) & "</v11:Value>"
                    strRequest += "</v11:ReferenceNumber>"
                End If

                strRequest += "<v11:PackageServiceOptions>"
                strRequest += "</v11:PackageServiceOptions>"
                strRequest += "</v11:Package>"
            Next

            strRequest += "</v11:Shipment>"
            ' Labels are asked for as GIF images on 4 by 6 stock.
            strRequest += "<v11:LabelSpecification>"
            strRequest += "<v11:LabelImageFormat>"
            strRequest += "<v11:Code>GIF</v11:Code>"
            strRequest += "</v11:LabelImageFormat>"
            strRequest += "<v11:LabelStockSize>"
            strRequest += "<v11:Height>4</v11:Height>"
            strRequest += "<v11:Width>6</v11:Width>"
            strRequest += "</v11:LabelStockSize></v11:LabelSpecification>"

            strRequest += "</v11:ShipmentRequest>"
            strRequest += "</soapenv:Body>"
            strRequest += "</soapenv:Envelope>"
            strRequest += "</strContents1>"

            ' Escaped ID 57 and supplier text " ITEM: M1 BATCH: B2 X" give "XCARRIER_UPS_GIF_57_
            ' ITEM_ M1 BATCH_ B2 X_" plus the Environment setting and ".xml". Non-supplier rows
            ' have an empty thirdparty, so two underscores follow the ID. The Environment setting
            ' is not escaped.
            strRequest += "<tname>XCARRIER_UPS_GIF_" + XmlText(d("ID")) + "_" + XmlText(thirdparty.Replace(":", "_")) + "_" + System.Configuration.ConfigurationManager.AppSettings("Environment") + ".xml</tname>"
            strRequest += "<isEncript></isEncript>"
            strRequest += "<opt1>xmlns=""processRequest""</opt1>"
            strRequest += "<opt3></opt3>"
            strRequest += "<opt4></opt4>"
            strRequest += "<opt5></opt5>"
            strRequest += "<opt6></opt6>"
            strRequest += "<opt7></opt7>"
            strRequest += "<opt8></opt8>"
            strRequest += "<opt9></opt9>"
            strRequest += "<opt10>Y</opt10>"

            strRequest += "</processRequest>"
            strRequest += "</soap:Body>"
            strRequest += "</soap:Envelope>"

            Try
                Console.WriteLine("Just before request at ID " + d("ID").ToString() + " and delivery number " + d("REQUESTNO").ToString())
                ' The ship request goes to this fixed local engine address; shippingurl is not
                ' used on this path.
                Dim request As HttpWebRequest = WebRequest.Create("http://localhost/ECSAPI/Service.asmx")
                ' With redirects off, a 3xx reply is returned rather than followed. It fails the
                ' OK check below, so nothing is recorded for the row.
                request.AllowAutoRedirect = False
                request.Method = "POST"
                request.ContentType = "text/xml; charset=utf-8"
                Dim requestStream As System.IO.Stream = request.GetRequestStream()
                ' The whole envelope is encoded as UTF-8, matching the charset in ContentType, and
                ' written in a single call.
                Dim DataToPost As Byte() = System.Text.Encoding.UTF8.GetBytes(strRequest)
                requestStream.Write(DataToPost, 0, DataToPost.Length)
                requestStream.Close()
                Try
                    requestStream.Dispose()
                Catch ex As Exception

                End Try

                Dim response As HttpWebResponse = Nothing
                ' 4xx and 5xx replies and connection failures raise a WebException, caught below.
                ' That handler only logs, so the batch row is not marked with an error.
                response = DirectCast(request.GetResponse(), HttpWebResponse)

                ' Only status 200 reaches the parsing; any other success code ends the method
                ' without a log line or a table update.
                If (response.StatusCode = HttpStatusCode.OK) Then
                    Dim responseStream As System.IO.Stream = response.GetResponseStream()
                    Dim responseStreamReader As System.IO.StreamReader = New System.IO.StreamReader(responseStream)
                    ' The whole reply is read into memory before the stream is closed; LoadXml
                    ' throws XmlException on non-XML text, which falls to the outer catch, so the
                    ' row is left untouched.
                    Dim responsestring As String = responseStreamReader.ReadToEnd
                    responseStreamReader.Close()
                    responseStreamReader.Dispose()

                    Dim resDoc As XmlDocument = New XmlDocument
                    resDoc.LoadXml(responsestring)
                    Console.WriteLine("Got response at ID " + d("ID").ToString() + " and delivery number " + d("REQUESTNO").ToString())
                    Try
                        ' Appends to a file named from REF1 and xcount, so calls with the same
                        ' pair add to one file; the masked request text is what gets written, and
                        ' any write failure is ignored.
                        Using swtemp As New StreamWriter("c:\Shipping\xml\response_" & d("REF1") & "_" & xcount & ".xml", True)
                            ' The password was inserted escaped in the Header, so this Replace escapes it
                            ' the same way to find and mask it before the text reaches disk.
                            swtemp.WriteLine(strRequest.Replace("<v1:Password>" + XmlText(account.UPSPassword) + "</v1:Password>", "<v1:Password>****</v1:Password>"))
                        End Using
                    Catch ex As Exception

                    End Try

                    ' Closing happens after the reply is read into resDoc, so a failure here
                    ' cannot affect the processing that follows.
                    Try
                        responseStream.Close()
                        responseStream.Dispose()
                        response.Close()
                        response.Dispose()
                    Catch ex As Exception

                    End Try
                    Dim TotalFreight As String = ""
                    Dim TrackNum As String = ""
                    Dim MasterTracking As String = ""
                    Dim errorstring As String = ""

                    ' Any element named Error anywhere in the reply marks the shipment as failed;
                    ' only the first one's InnerText, which joins the text of all its descendants,
                    ' is stored.
                    If resDoc.GetElementsByTagName("Error").Count > 0 Then

                        errorstring = resDoc.GetElementsByTagName("Error")(0).InnerText
                        Console.WriteLine("Error occured for " & d("batchno") & " message -" & errorstring)
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' Both tables take the same statement shape; the error path writes
                            ' carrier, service and ERROR_DESC and leaves status unchanged.
                            sqlstr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc  where batchno=@batchno and ID = @id"
                        Else
                            sqlstr = "update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service , ERROR_DESC=@errordesc  where batchno=@batchno and ID = @id"

                        End If

                        Try
                            Using cn As New SqlClient.SqlConnection(xCarrierConnectionString)
                                cn.Open()
                                Dim cmd4 As New SqlClient.SqlCommand(sqlstr, cn)
                                ' If(service, "") gives the parameter a value even when service is
                                ' Nothing.
                                cmd4.Parameters.AddWithValue("@service", If(service, ""))
                                cmd4.Parameters.AddWithValue("@errordesc", errorstring)
                                cmd4.Parameters.AddWithValue("@batchno", d("batchno").ToString())
                                ' @id takes d("ID") in its own type, while @batchno is always sent
                                ' as text from ToString.
                                cmd4.Parameters.AddWithValue("@id", d("ID"))
                                cmd4.ExecuteNonQuery()
                                cn.Close()
                            End Using
                            Console.WriteLine("Updated at ID " + d("ID").ToString() + " and delivery number " + d("REQUESTNO").ToString())

                        Catch ex As Exception

                        End Try
                    Else
                        ' ReadShipment throws NullReferenceException when the reply has no
                        ' MasterTracking element, which skips both the update and the save and
                        ' ends in the outer catch.
                        MasterTracking = ReadShipment(resDoc, TotalFreight)

                        Console.WriteLine("Came for Update query at ID " + d("ID").ToString() + " and delivery number " + d("REQUESTNO").ToString())
                        If IsSupplier.ToUpper = "TRUE" Then
                            ' A success clears ERROR_DESC left by an earlier failed attempt and
                            ' stores the freight text as returned by ReadShipment, "USD" already
                            ' removed.
                            sqlstr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set carrier='UPS', service=@service ,ERROR_DESC='',Tracking_No =@tracking,Freight=@freight , status='Shipped'  where batchno=@batchno  and ID = @id"
                        Else
                            sqlstr = "update XCARRIER_BATCH_SHIPMENTS set carrier='UPS', service=@service ,ERROR_DESC='',Tracking_No =@tracking,Freight=@freight , status='Shipped'  where batchno=@batchno  and ID = @id"
                        End If

                        Try
                            Using cn As New SqlClient.SqlConnection(xCarrierConnectionString)
                                cn.Open()
                                Dim cmd4 As New SqlClient.SqlCommand(sqlstr, cn)
                                cmd4.Parameters.AddWithValue("@service", If(service, ""))
                                ' Only the master tracking number goes into Tracking_No. The full
                                ' comma list goes to SaveShipment.TRACKINGNUMS in SaveShipmentData.
                                cmd4.Parameters.AddWithValue("@tracking", If(MasterTracking, ""))
                                cmd4.Parameters.AddWithValue("@freight", If(TotalFreight, ""))
                                cmd4.Parameters.AddWithValue("@batchno", d("batchno").ToString())
                                cmd4.Parameters.AddWithValue("@id", d("ID"))
                                cmd4.ExecuteNonQuery()
                                cn.Close()
                            End Using
                            Console.WriteLine("Updated shipped status")

                        Catch ex As Exception
                            ' A failed status update is only logged. The SaveShipment fill and
                            ' Save below still run, so the detail save can succeed while the
                            ' batch row stays unshipped.
                            Console.WriteLine("Error in update shipped status" + ex.Message.ToString())

                        End Try

                        ' Runs after the table update and uses the same MasterTracking and
                        ' TotalFreight, plus strTrackNums as just set by ReadShipment.
                        SaveShipmentData(resDoc, MasterTracking, TotalFreight, "UPS")



                    End If

                End If
            Catch ex As WebException
                ' Logs the WebExceptionStatus as its integer value next to the message; nothing is
                ' written to the batch table.
                Console.WriteLine("Web exception occured for " & d("ID").ToString() & " and delivery number " & d("REQUESTNO").ToString() & " Exception is " & ex.Message.ToString() & " Code is " & CInt(ex.Status))
            End Try

        Catch ex As Exception

        End Try
        responsecount = responsecount + 1
    End Sub

    ''' <summary>
    ''' Voids the shipment TrackingNo through the shipping engine at shippingurl and records the
    ''' outcome on the batch row. Every failure is caught and logged.
    ''' </summary>
    Public Sub voidShipment_SOAP()
        Try
            ' VoidRequest builds the UPS XML, PostRequest sends it under a tname built from the
            ' escaped ID, and RecordVoid writes the reply; an exception at any step skips the
            ' steps after it.
            RecordVoid(PostRequest(VoidRequest(), "XCARRIER_VOID_" + XmlText(d("ID")) + ".xml"))
        Catch ex As Exception
            Console.WriteLine("exception in void of " + TrackingNo + " " + ex.Message.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' UPS's VoidShipmentRequest for TrackingNo, with the account's void URL and credentials.
    ''' </summary>
    Protected Overridable Function VoidRequest() As String
        ' Reads TrackingNo and account but not d, so an override can change the XML without
        ' touching PostRequest or RecordVoid.
        Dim strRequest As String = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v1=""http://www.ups.com/XMLSchema/XOLTWS/UPSS/v1.0"" xmlns:v11=""http://www.ups.com/XMLSchema/XOLTWS/Void/v1.1"" xmlns:v12=""http://www.ups.com/XMLSchema/XOLTWS/Common/v1.0"">"
        ' The PWC block here carries only OriginalResponseRequired and the URL, fewer settings
        ' than the ship request.
        strRequest += "<PWC><OriginalResponseRequired>1</OriginalResponseRequired><URL>" + XmlText(account.UPSURL) + "</URL></PWC>"
        strRequest += "<soapenv:Header><v1:UPSSecurity><v1:UsernameToken>"
        strRequest += "<v1:Username>" + XmlText(account.UPSUserid) + "</v1:Username>"
        strRequest += "<v1:Password>" + XmlText(account.UPSPassword) + "</v1:Password>"
        strRequest += "</v1:UsernameToken><v1:ServiceAccessToken><v1:AccessLicenseNumber>YOUR_UPS_ACCESS_LICENSE_NUMBER</v1:AccessLicenseNumber></v1:ServiceAccessToken></v1:UPSSecurity></soapenv:Header>"
        strRequest += "<soapenv:Body><v11:VoidShipmentRequest><v12:Request><v12:RequestOption>1</v12:RequestOption></v12:Request>"
        strRequest += "<v11:VoidShipment><v11:ShipmentIdentificationNumber>" + XmlText(TrackingNo) + "</v11:ShipmentIdentificationNumber></v11:VoidShipment>"
        strRequest += "</v11:VoidShipmentRequest></soapenv:Body></soapenv:Envelope>"
        Return strRequest
    End Function

    ''' <summary>
    ''' Wraps a carrier request in the processRequest envelope, posts it to the shipping engine at
    ''' shippingurl and returns the reply. A failed post throws to the caller.
    ''' </summary>
    Protected Function PostRequest(ByVal carrierRequest As String, ByVal tname As String) As XmlDocument
        ' carrierRequest and tname are inserted as raw text, so the caller must pass well-formed
        ' XML and an already escaped name, as voidShipment_SOAP does for the ID.
        Dim strRequest As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><processRequest xmlns=""processRequest"">"
        strRequest += "<strContents1>" + carrierRequest + "</strContents1>"
        strRequest += "<tname>" + tname + "</tname>"
        strRequest += "</processRequest></soap:Body></soap:Envelope>"
        ' AllowAutoRedirect keeps the HttpWebRequest default of following redirects, unlike the
        ' ship post, which turns it off.
        Dim request As HttpWebRequest = WebRequest.Create(shippingurl)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        Dim DataToPost As Byte() = System.Text.Encoding.UTF8.GetBytes(strRequest)
        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(DataToPost, 0, DataToPost.Length)
        End Using
        Dim resDoc As New XmlDocument
        ' GetResponse throws WebException for error statuses and failed connections, and Load
        ' throws XmlException for a non-XML body; both reach the caller before any table update.
        Using response As WebResponse = request.GetResponse()
            resDoc.Load(response.GetResponseStream())
        End Using
        Return resDoc
    End Function

    ''' <summary>
    ''' Records a void reply on the row: the first Error element's text in ERROR_DESC, or else
    ''' status Cancelled with ERROR_DESC cleared.
    ''' </summary>
    Protected Sub RecordVoid(ByVal resDoc As XmlDocument)
        ' The first Error element's text is passed as the one value for @p0, so it reaches the
        ' table as a parameter, not as part of the SQL text.
        If resDoc.GetElementsByTagName("Error").Count > 0 Then
            Console.WriteLine("Void failed for " + TrackingNo + " message -" + resDoc.GetElementsByTagName("Error")(0).InnerText)
            UpdateShipmentRow("ERROR_DESC=@p0", resDoc.GetElementsByTagName("Error")(0).InnerText)
        Else
            Console.WriteLine("Voided " + TrackingNo)
            ' With no values, only @batchno and @id are bound; the status and the cleared
            ' ERROR_DESC are fixed SQL text.
            UpdateShipmentRow("ERROR_DESC='', status='Cancelled'")
        End If
    End Sub

    ''' <summary>
    ''' Sets the given columns on this row d of the batch shipments table, the supplier one when
    ''' IsSupplier is "TRUE", matched by batchno and ID. The values go in as @p0, @p1 and so on.
    ''' </summary>
    Protected Sub UpdateShipmentRow(ByVal columns As String, ByVal ParamArray values() As Object)
        Dim sqlstr As String
        If IsSupplier.ToUpper = "TRUE" Then
            ' For example, columns "ERROR_DESC=@p0" with one value builds "update
            ' XCARRIER_BATCH_SHIPMENTS set ERROR_DESC=@p0 where batchno=@batchno and ID = @id" and
            ' binds @p0. The columns text is spliced in as it is, so it has to come from code,
            ' with data passed through values.
            sqlstr = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set " + columns + " where batchno=@batchno and ID = @id"
        Else
            sqlstr = "update XCARRIER_BATCH_SHIPMENTS set " + columns + " where batchno=@batchno and ID = @id"
        End If
        ' Uses connectionstring, not the xCarrierConnectionString that processUPSRequest updates
        ' through.
        Using cn As New SqlClient.SqlConnection(connectionstring)
            cn.Open()
            Dim cmd As New SqlClient.SqlCommand(sqlstr, cn)
            ' Placeholder numbers follow the positions of the values: the first value is @p0, the
            ' second @p1, and the columns text has to name exactly these.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.Parameters.AddWithValue("@batchno", d("batchno").ToString())
            cmd.Parameters.AddWithValue("@id", d("ID"))
            ' The affected-row count is not checked, so a batchno and ID pair that matches no row
            ' passes without notice.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads a ship reply: returns MasterTracking, adds every TrackingNumber to strTrackNums and
    ''' sets TotalFreight. processUPSRequest and WMS_FEDEX.processShipment_SOAP both use it.
    ''' </summary>
    Protected Function ReadShipment(ByVal resDoc As XmlDocument, ByRef TotalFreight As String) As String
        Dim MasterTracking As String
                        ' The first MasterTracking element's text is returned; a reply without one
                        ' throws here before strTrackNums or TotalFreight change.
                        MasterTracking = resDoc.GetElementsByTagName("MasterTracking")(0).InnerText

                        ' strTrackNums is a class field, cleared here so that it holds only this
                        ' reply's numbers.
                        strTrackNums = String.Empty
                        ' TrackingNumber texts are joined with commas in document order, e.g. A, B
                        ' and C give "A,B,C"; a reply with none leaves strTrackNums empty.
                        For ti As Integer = 0 To resDoc.GetElementsByTagName("TrackingNumber").Count - 1
                            If strTrackNums.Length = 0 Then
                                strTrackNums = resDoc.GetElementsByTagName("TrackingNumber")(ti).InnerText
                            Else
                                strTrackNums = strTrackNums + "," + resDoc.GetElementsByTagName("TrackingNumber")(ti).InnerText
                            End If
                        Next
                        Try
                            ' A missing TotalFreight element throws and is caught, so TotalFreight
                            ' keeps the caller's value; "12.34USD" becomes "12.34", and "USD" is
                            ' removed wherever it occurs.
                            TotalFreight = resDoc.GetElementsByTagName("TotalFreight")(0).InnerText
                            TotalFreight = TotalFreight.Replace("USD", "")
                        Catch ex As Exception

                        End Try
        Return MasterTracking
    End Function

    ''' <summary>
    ''' Fills SaveShipment from the row d and a successful ship reply, and saves the shipment.
    ''' processUPSRequest and WMS_FEDEX.processShipment_SOAP both use it.
    ''' </summary>
    Protected Sub SaveShipmentData(ByVal resDoc As XmlDocument, ByVal MasterTracking As String, ByVal TotalFreight As String, ByVal carrier As String)
                        'save to SaveShipment
                        objSaveShipment = New SaveShipment
                        ' CInt runs outside the guarded block, so a DBNull ID throws to the caller
                        ' before anything is filled or saved.
                        objSaveShipment.BatchAutoID = CInt(d("ID"))

                        ' When REQUESTNO is DBNull, DELIVERY_NUM keeps its empty default. ToString
                        ' below then yields "".
                        If Not IsDBNull(d("REQUESTNO")) Then
                            objSaveShipment.DELIVERY_NUM = d("REQUESTNO")
                        End If
                        ' Each record saved here is labelled "Manual" as its feeder system,
                        ' whichever caller supplied it.
                        objSaveShipment.FEEDERSYSTEM_NAME = "Manual"
                        If Not IsDBNull(d("SHIPDATE")) Then
                            ' CREATED_ON takes the row's SHIPDATE value, while SHIP_DATE further
                            ' down is built from the SHIPDATE and SHIPTIME fields.
                            objSaveShipment.CREATED_ON = d("SHIPDATE")
                        End If

                        ' The carrier argument is the only carrier-specific value passed in;
                        ' processUPSRequest passes "UPS".
                        objSaveShipment.CARRIER_DESCRIPTION = carrier
                        ' Only for requests starting with "PW" are characters 3 and 4 taken as the
                        ' order type, e.g. "PWSO1234" gives "SO". A value like "PW" or "PWX" is
                        ' too short, so Substring throws before the guarded block below and
                        ' Save is skipped.
                        If d("REQUESTNO").ToString().StartsWith("PW") Then
                            objSaveShipment.ORDER_TYPE = d("REQUESTNO").ToString().Substring(2, 2)
                        Else
                            If IsSupplier.ToUpper = "TRUE" Then
                                objSaveShipment.ORDER_TYPE = "PO"
                            Else
                                objSaveShipment.ORDER_TYPE = "DN"
                            End If
                        End If

                        Console.WriteLine("Before save objects fills")

                        ' Any missing column or failed cast in this block aborts the fill and
                        ' skips Save. The failure is only logged.
                        Try
                            ' From here each DBNull-guarded column keeps SaveShipment's default
                            ' when null, while a non-null value that CType cannot turn into a
                            ' String throws and skips Save.
                            objSaveShipment.SERVICE_LEVEL_NAME = service
                            objSaveShipment.THIRDPARTY_ACCOUNTNUM = ""
                            objSaveShipment.THIRDPARTY_ZIPCODE = ""
                            objSaveShipment.THIRDPARTY_COUNTRYCODE = ""
                            objSaveShipment.CARRIER_ID = CARRIER_ID


                            If Not IsDBNull(d("PO")) Then
                                objSaveShipment.PO = CType(d("PO"), String)
                            End If

                            If Not IsDBNull(d("INVOICENO")) Then
                                objSaveShipment.INVOICE = CType(d("INVOICENO"), String)
                            End If

                            objSaveShipment.REFERENCE = ""
                            If Not IsDBNull(d("REF1")) Then
                                objSaveShipment.REFERENCE1 = CType(d("REF1"), String)
                            End If

                            If Not IsDBNull(d("REF2")) Then
                                objSaveShipment.REFERENCE2 = CType(d("REF2"), String)
                            End If

                            If Not IsDBNull(d("UNITVALUE")) Then
                                objSaveShipment.CUSTOMEVALUE = CType(d("UNITVALUE"), String)
                            End If

                            objSaveShipment.PAYMENT_TERM = "Sender"
                            objSaveShipment.PAYMENT_CODE = "Sender"

                            If Not IsDBNull(d("SHIPTOCOMPANY")) Then
                                objSaveShipment.SHIPTO_COMPANY = CType(d("SHIPTOCOMPANY"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOCONTACT")) Then
                                objSaveShipment.SHIPTO_CONTACT = CType(d("SHIPTOCONTACT"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE1")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE1 = CType(d("SHIPTOADDRESSLINE1"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE2")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE2 = CType(d("SHIPTOADDRESSLINE2"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOADDRESSLINE3")) Then
                                objSaveShipment.SHIPTO_ADDRESSLINE3 = CType(d("SHIPTOADDRESSLINE3"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOCITY")) Then
                                objSaveShipment.SHIPTO_CITY = CType(d("SHIPTOCITY"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOSTATE")) Then
                                objSaveShipment.SHIPTO_STATE = CType(d("SHIPTOSTATE"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOCOUNTRY")) Then
                                objSaveShipment.SHIPTO_COUNTRY = CType(d("SHIPTOCOUNTRY"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOZIPCODE")) Then
                                objSaveShipment.SHIPTO_ZIPCODE = CType(d("SHIPTOZIPCODE"), String)
                            End If
                            If Not IsDBNull(d("SHIPTOPHONE")) Then
                                objSaveShipment.SHIPTO_PHONE = CType(d("SHIPTOPHONE"), String)
                            End If
                            objSaveShipment.SHIPTO_FAX = ""
                            If Not IsDBNull(d("SHIPTOEMAIL")) Then
                                objSaveShipment.SHIPTO_EMAIL = CType(d("SHIPTOEMAIL"), String)
                            End If
                            If Not IsDBNull(d("CUSTOMER_ID")) Then
                                objSaveShipment.COMPANY_ID = CType(d("CUSTOMER_ID"), String)
                            End If
                            If Not IsDBNull(d("PLANT_ID")) Then
                                objSaveShipment.PLANT_ID = CType(d("PLANT_ID"), String)
                            End If

                            ' The stored ship-from company is plant.company without the " Inc" the
                            ' packing slip adds, and differs from the row's SHIPFROMCOMPANY used
                            ' as the UPS Shipper name.
                            objSaveShipment.SHIPFROM_COMPANY = plant.company
                            If Not IsDBNull(d("SHIPFROMCONTACT")) Then
                                objSaveShipment.SHIPFROM_CONTACT = CType(d("SHIPFROMCONTACT"), String)
                            End If
                            If Not IsDBNull(d("SHIPFROMADDRESSLINE1")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE1 = CType(d("SHIPFROMADDRESSLINE1"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMADDRESSLINE2")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE2 = CType(d("SHIPFROMADDRESSLINE2"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMADDRESSLINE3")) Then
                                objSaveShipment.SHIPFROM_ADDRESSLINE3 = CType(d("SHIPFROMADDRESSLINE3"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMCITY")) Then
                                objSaveShipment.SHIPFROM_CITY = CType(d("SHIPFROMCITY"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMSTATE")) Then
                                objSaveShipment.SHIPFROM_STATE = CType(d("SHIPFROMSTATE"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMCOUNTRY")) Then
                                objSaveShipment.SHIPFROM_COUNTRY = CType(d("SHIPFROMCOUNTRY"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMZIPCODE")) Then
                                objSaveShipment.SHIPFROM_ZIPCODE = CType(d("SHIPFROMZIPCODE"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMPHONE")) Then
                                objSaveShipment.SHIPFROM_PHONE = CType(d("SHIPFROMPHONE"), String)
                            End If

                            objSaveShipment.SHIPFROM_FAX = ""

                            If Not IsDBNull(d("SHIPFROMEMAIL")) Then
                                objSaveShipment.SHIPFROM_EMAIL = CType(d("SHIPFROMEMAIL"), String)
                            End If


                            objSaveShipment.PAYER_COMPANY = ""
                            objSaveShipment.PAYER_CONTACT = ""
                            objSaveShipment.PAYER_ADDRESSLINE1 = ""
                            objSaveShipment.PAYER_ADDRESSLINE2 = ""
                            objSaveShipment.PAYER_ADDRESSLINE3 = ""
                            objSaveShipment.PAYER_CITY = ""
                            objSaveShipment.PAYER_STATE = ""
                            objSaveShipment.PAYER_COUNTRY = ""
                            objSaveShipment.PAYER_ZIPCODE = ""
                            objSaveShipment.PAYER_PHONE = ""
                            objSaveShipment.PAYER_FAX = ""
                            objSaveShipment.PAYER_EMAIL = ""

                            ' ACCOUNT_NUMBER is the same account the request billed through
                            ' BillShipper.
                            objSaveShipment.ACCOUNT_NUMBER = account.UPSAccount
                            objSaveShipment.COST_CENTER = ""
                            objSaveShipment.SALES_ORDER = ""
                            objSaveShipment.SHIP_PROCESSED_DATE = ""
                            ' QTY is known non-null here because Convert.ToInt32 in the package
                            ' loop would already have thrown on DBNull.
                            objSaveShipment.QUANTITY = CType(d("QTY"), String)


                            If Not IsDBNull(d("SHIPDATE")) Then
                                ' The guard tests the row's SHIPDATE column, but the stored value
                                ' comes from the SHIPDATE and SHIPTIME fields.
                                objSaveShipment.SHIP_DATE = SHIPDATE + " " + SHIPTIME
                            End If
                            objSaveShipment.USER_EMAIL = ""

                            objSaveShipment.LATITUDE = ""
                            objSaveShipment.LONGITUTE = ""
                            objSaveShipment.MODE_OF_TRASPORT = ""
                            objSaveShipment.FEEDERSYSTEM_ID = ""
                            If Not IsDBNull(d("PLANT_NAME")) Then
                                objSaveShipment.PLANT_NAME = CType(d("PLANT_NAME"), String)
                            End If

                            If Not IsDBNull(d("LOGIN_ID")) Then
                                ' LOGIN_ID fills both CREATED_BY here and LOGIN_ID below.
                                objSaveShipment.CREATED_BY = CType(d("LOGIN_ID"), String)
                            End If

                            objSaveShipment.POD_DATETIME = ""
                            objSaveShipment.POD_SIGNATURE = ""

                            If Not IsDBNull(d("LOGIN_ID")) Then
                                objSaveShipment.LOGIN_ID = CType(d("LOGIN_ID"), String)
                            End If

                            ' Unlike the request XML, this cast does not tolerate DBNull. A null
                            ' WEIGHT throws, is caught below, and skips Save.
                            objSaveShipment.TOTAL_WEIGHT = CType(d("WEIGHT"), String)

                            ' SUPPLIER_ID stays empty even for supplier rows, whose packing slip
                            ' carried the row's SUPPLIER_ID.
                            objSaveShipment.SUPPLIER_ID = ""
                            ' The SHIPPER fields repeat the SHIPFROM values filled above, with
                            ' plant.company as the company.
                            objSaveShipment.SHIPPER_COMPANY = plant.company
                            If Not IsDBNull(d("SHIPFROMCONTACT")) Then
                                objSaveShipment.SHIPPER_CONTACT = CType(d("SHIPFROMCONTACT"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMADDRESSLINE1")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE1 = CType(d("SHIPFROMADDRESSLINE1"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMADDRESSLINE2")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE2 = CType(d("SHIPFROMADDRESSLINE2"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMADDRESSLINE3")) Then
                                objSaveShipment.SHIPPER_ADDRESSLINE3 = CType(d("SHIPFROMADDRESSLINE3"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMCITY")) Then
                                objSaveShipment.SHIPPER_CITY = CType(d("SHIPFROMCITY"), String)
                            End If

                            If Not IsDBNull(d("SHIPFROMSTATE")) Then
                                objSaveShipment.SHIPPER_STATE = CType(d("SHIPFROMSTATE"), String)
                            End If
                            If Not IsDBNull(d("SHIPFROMCOUNTRY")) Then
                                objSaveShipment.SHIPPER_COUNTRY = CType(d("SHIPFROMCOUNTRY"), String)
                            End If
                            If Not IsDBNull(d("SHIPFROMZIPCODE")) Then
                                objSaveShipment.SHIPPER_ZIPCODE = CType(d("SHIPFROMZIPCODE"), String)
                            End If
                            If Not IsDBNull(d("SHIPFROMPHONE")) Then
                                objSaveShipment.SHIPPER_PHONE = CType(d("SHIPFROMPHONE"), String)
                            End If
                            objSaveShipment.SHIPPER_FAX = ""
                            If Not IsDBNull(d("SHIPFROMEMAIL")) Then
                                objSaveShipment.SHIPPER_EMAIL = CType(d("SHIPFROMEMAIL"), String)
                            End If

                            objSaveShipment.RoHS = ""
                            objSaveShipment.ACTIVE_SHIPMENT = "true"
                            objSaveShipment.SHIPMENT_STATUS = "Shipped"
                            objSaveShipment.STATUS_CODE = "SPD"
                            objSaveShipment.POD_STATUS = "Shipped"
                            ' TRACKING_NUMBER holds the master number; published and discount
                            ' freight both receive the same TotalFreight text.
                            objSaveShipment.TRACKING_NUMBER = MasterTracking
                            objSaveShipment.PICKUPCONFORMATION_NUM = ""
                            objSaveShipment.PUBLISHED_FREIGHT = TotalFreight
                            objSaveShipment.DISCOUNT_FREIGHT = TotalFreight

                            ' SaveShipment receives connectionstring, the same one
                            ' UpdateShipmentRow uses.
                            objSaveShipment.connectionstring = connectionstring
                            If Not IsDBNull(d("DESCRIPTION")) Then
                                objSaveShipment.DESCRIPTION = CType(d("DESCRIPTION"), String)
                            End If

                            If Not IsDBNull(d("MATERIALID")) Then
                                objSaveShipment.strItemNumber = CType(d("MATERIALID"), String)
                            End If

                            ' The comma list ReadShipment built for this reply.
                            objSaveShipment.TRACKINGNUMS = strTrackNums
                            objSaveShipment.ISSupplier = IsSupplier
                            objSaveShipment.SUPPLIER_PLANTID = SUPPLIER_PLANTID

                            If Not IsDBNull(d("NOTESORREASON")) Then
                                objSaveShipment.NOTES = CType(d("NOTESORREASON"), String)
                            End If

                            ' The whole reply document goes along with the record, not only the
                            ' values extracted from it.
                            objSaveShipment.XMLForDocs = resDoc
                            Console.WriteLine("Before save call")

                            ' Save failures are logged below and do not affect the batch row
                            ' already updated above.
                            objSaveShipment.Save()
                        Catch ex As Exception
                            Console.WriteLine("exception in Save objects" + ex.Message.ToString())
                        End Try
    End Sub


    ''' <summary>
    ''' "" &amp; value turns Nothing and DBNull into an empty string and other values into their
    ''' string form; SecurityElement.Escape then replaces &amp;, &lt;, &gt;, quotes and apostrophes,
    ''' so "A&amp;B &lt;C&gt;" becomes "A&amp;amp;B &amp;lt;C&amp;gt;".
    ''' </summary>
    Protected Shared Function XmlText(value As Object) As String
        Return SecurityElement.Escape("" & value)
    End Function


End Class

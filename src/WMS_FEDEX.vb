''' <summary>
''' Ships and voids the FedEx rows of a batch through the shipping engine at shippingurl, as
''' UPS_Process does for UPS rows: the same fields, the same reply handling and shipment save,
''' with FedEx's own requests and the FedEx account of the supplier plant.
''' </summary>
Public Class WMS_FEDEX
    Inherits UPS_Process

    Public ID As String = ""
    Public fbatchid As String = ""
    Public fPLANTID As String = ""

    ''' <summary>
    ''' Sends FedEx's ProcessShipmentRequest for row d, one package line per unit of QTY. On
    ''' success the row is Shipped and the shipment saved; an Error reply goes into ERROR_DESC.
    ''' Every failure is caught and logged.
    ''' </summary>
    Public Sub processShipment_SOAP()
        Try
            account = FedExAccount("URL_ACCEPT")
            Dim strRequest As String = RequestStart()
            strRequest += "<v26:ProcessShipmentRequest>" + Credentials()
            strRequest += "<v26:RequestedShipment>"
            strRequest += "<v26:ShipTimestamp>" + XmlText(SHIPDATE + "T" + SHIPTIME) + "</v26:ShipTimestamp>"
            strRequest += "<v26:DropoffType>REGULAR_PICKUP</v26:DropoffType>"
            strRequest &= "<v26:ServiceType>" & XmlText(s("SERVICE_LEVEL_CODE")) & "</v26:ServiceType>"
            strRequest += "<v26:PackagingType>YOUR_PACKAGING</v26:PackagingType>"
            strRequest += "<v26:Shipper>" + Party(plant.company, "SHIPFROM") + "</v26:Shipper>"
            strRequest += "<v26:Recipient>" + Party(d("SHIPTOCOMPANY"), "SHIPTO") + "</v26:Recipient>"
            strRequest += "<v26:ShippingChargesPayment><v26:PaymentType>SENDER</v26:PaymentType><v26:Payor><v26:ResponsibleParty>"
            strRequest += "<v26:AccountNumber>" + XmlText(account.UPSAccount) + "</v26:AccountNumber>"
            strRequest += "</v26:ResponsibleParty></v26:Payor></v26:ShippingChargesPayment>"
            strRequest += "<v26:LabelSpecification><v26:LabelFormatType>COMMON2D</v26:LabelFormatType><v26:ImageType>PNG</v26:ImageType></v26:LabelSpecification>"
            strRequest &= "<v26:PackageCount>" & XmlText(d("QTY")) & "</v26:PackageCount>"
            For bi As Integer = 0 To Convert.ToInt32(d("QTY")) - 1
                strRequest &= "<v26:RequestedPackageLineItems><v26:SequenceNumber>" & (bi + 1) & "</v26:SequenceNumber>"
                strRequest &= "<v26:Weight><v26:Units>LB</v26:Units><v26:Value>" & XmlText(d("WEIGHT")) & "</v26:Value></v26:Weight>"
                strRequest &= "<v26:CustomerReferences><v26:CustomerReferenceType>CUSTOMER_REFERENCE</v26:CustomerReferenceType><v26:Value>" & XmlText(d("REQUESTNO")) & "</v26:Value></v26:CustomerReferences>"
                strRequest += "</v26:RequestedPackageLineItems>"
            Next
            strRequest += "</v26:RequestedShipment></v26:ProcessShipmentRequest></soapenv:Body></soapenv:Envelope>"

            Dim resDoc As Xml.XmlDocument = PostRequest(strRequest, "XCARRIER_FEDEX_" + XmlText(d("ID")) + ".xml")
            If resDoc.GetElementsByTagName("Error").Count > 0 Then
                Dim errorstring As String = resDoc.GetElementsByTagName("Error")(0).InnerText
                Console.WriteLine("Error occured for " & d("batchno") & " message -" & errorstring)
                UpdateShipmentRow("carrier='FEDEX', service=@p0, ERROR_DESC=@p1", If(service, ""), errorstring)
            Else
                Dim TotalFreight As String = ""
                Dim MasterTracking As String = ReadShipment(resDoc, TotalFreight)
                UpdateShipmentRow("carrier='FEDEX', service=@p0, ERROR_DESC='', Tracking_No=@p1, Freight=@p2, status='Shipped'", If(service, ""), MasterTracking, TotalFreight)
                Console.WriteLine("Updated shipped status at ID " + d("ID").ToString())
                SaveShipmentData(resDoc, MasterTracking, TotalFreight, "FEDEX")
            End If
        Catch ex As Exception
            Console.WriteLine("exception in FedEx shipment at ID " + d("ID").ToString() + " " + ex.Message.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' FedEx's DeleteShipmentRequest for TrackingNo, with the FedEx account's void URL. The
    ''' inherited voidShipment_SOAP sends it and records the outcome on the row.
    ''' </summary>
    Protected Overrides Function VoidRequest() As String
        account = FedExAccount("URLVOID")
        Dim strRequest As String = RequestStart()
        strRequest += "<v26:DeleteShipmentRequest>" + Credentials()
        strRequest += "<v26:TrackingId><v26:TrackingIdType>FEDEX</v26:TrackingIdType>"
        strRequest += "<v26:TrackingNumber>" + XmlText(TrackingNo) + "</v26:TrackingNumber></v26:TrackingId>"
        strRequest += "<v26:DeletionControl>DELETE_ALL_PACKAGES</v26:DeletionControl>"
        strRequest += "</v26:DeleteShipmentRequest></soapenv:Body></soapenv:Envelope>"
        Return strRequest
    End Function

    ''' <summary>
    ''' The FedEx account of the supplier plant, as Batch reads the UPS one. urlColumn names the URL
    ''' it carries: URL_ACCEPT to ship, URLVOID to void.
    ''' </summary>
    Private Function FedExAccount(ByVal urlColumn As String) As Accounts
        Dim fedex As New Accounts
        Using cn As New SqlClient.SqlConnection(connectionstring)
            Dim da As New SqlClient.SqlDataAdapter("SELECT ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_ACCEPT,URLVOID FROM XCARRIER_SUPPLIER_CARRIER WHERE PLANT_ID=@PLANT_ID AND CARRIER = 'FEDEX'", cn)
            da.SelectCommand.Parameters.AddWithValue("@PLANT_ID", SUPPLIER_PLANTID)
            Dim ds As New DataSet
            da.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                fedex.UPSAccount = ds.Tables(0).Rows(0)("ACCOUNT_NUMBER").ToString()
                fedex.UPSUserid = ds.Tables(0).Rows(0)("USER_ID").ToString()
                fedex.UPSPassword = ds.Tables(0).Rows(0)("PASSWORD").ToString()
                fedex.UPSURL = ds.Tables(0).Rows(0)(urlColumn).ToString()
            End If
        End Using
        Return fedex
    End Function

    ''' <summary>
    ''' The carrier envelope up to its Body, with the PWC block that names the carrier URL.
    ''' </summary>
    Private Function RequestStart() As String
        Return "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:v26=""http://fedex.com/ws/ship/v26"">" +
            "<PWC><OriginalResponseRequired>1</OriginalResponseRequired><URL>" + XmlText(account.UPSURL) + "</URL></PWC>" +
            "<soapenv:Header/><soapenv:Body>"
    End Function

    ''' <summary>
    ''' The authentication, client and version details that every FedEx request starts with.
    ''' </summary>
    Private Function Credentials() As String
        Return "<v26:WebAuthenticationDetail><v26:UserCredential><v26:Key>" + XmlText(account.UPSUserid) + "</v26:Key>" +
            "<v26:Password>" + XmlText(account.UPSPassword) + "</v26:Password></v26:UserCredential></v26:WebAuthenticationDetail>" +
            "<v26:ClientDetail><v26:AccountNumber>" + XmlText(account.UPSAccount) + "</v26:AccountNumber><v26:MeterNumber></v26:MeterNumber></v26:ClientDetail>" +
            "<v26:Version><v26:ServiceId>ship</v26:ServiceId><v26:Major>26</v26:Major><v26:Intermediate>0</v26:Intermediate><v26:Minor>0</v26:Minor></v26:Version>"
    End Function

    ''' <summary>
    ''' A FedEx party: the company given, and the contact, phone and address from the row's columns
    ''' that start with prefix (SHIPFROM or SHIPTO).
    ''' </summary>
    Private Function Party(ByVal company As Object, ByVal prefix As String) As String
        Return "<v26:Contact><v26:PersonName>" & XmlText(d(prefix + "CONTACT")) & "</v26:PersonName>" &
            "<v26:CompanyName>" & XmlText(company) & "</v26:CompanyName>" &
            "<v26:PhoneNumber>" & XmlText(d(prefix + "PHONE")) & "</v26:PhoneNumber></v26:Contact>" &
            "<v26:Address><v26:StreetLines>" & XmlText(d(prefix + "ADDRESSLINE1")) & "</v26:StreetLines>" &
            "<v26:StreetLines>" & XmlText(d(prefix + "ADDRESSLINE2")) & "</v26:StreetLines>" &
            "<v26:City>" & XmlText(d(prefix + "CITY")) & "</v26:City>" &
            "<v26:StateOrProvinceCode>" & XmlText(d(prefix + "STATE")) & "</v26:StateOrProvinceCode>" &
            "<v26:PostalCode>" & XmlText(d(prefix + "ZIPCODE")) & "</v26:PostalCode>" &
            "<v26:CountryCode>" & XmlText(d(prefix + "COUNTRY")) & "</v26:CountryCode></v26:Address>"
    End Function

End Class

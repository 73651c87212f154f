' Records one shipment in SQL Server from values a caller puts in the public fields. Save first
' creates one package per unit of QUANTITY, each with a single item line. It then inserts the
' shipment through a stored procedure that returns its shipping number. With that number it stamps
' the batch row, the new packages (paired with TRACKINGNUMS by position) and the ship request, and
' last SaveDocuments stores document and URL rows read from XMLForDocs. ISSupplier switches most
' steps between supplier and regular procedures and tables. GetMAXPackID supplies each package
' insert's @ID, and WriteLOG appends progress and errors to a text file.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Public Class SaveShipment

    ''' <summary>
    ''' Every database step opens its own connection from this string and runs its command on its
    ''' own, so no step shares a transaction with another.
    ''' </summary>
    Public connectionstring As String = String.Empty
    ''' <summary>
    ''' Read only at the end of Save, where it is passed to SaveDocuments once the shipment insert
    ''' has returned a shipping number above zero.
    ''' </summary>
    Public XMLForDocs As XmlDocument
    ''' <summary>
    ''' Compared case-insensitively with "TRUE", so "true" and "True" both pick the supplier
    ''' procedures and tables; any other text, including the empty default, picks the regular ones.
    ''' </summary>
    Public ISSupplier As String = String.Empty
    ''' <summary>
    ''' Set from the shipment procedure's output in Save and read by the follow-up updates and
    ''' SaveDocuments. It is not cleared when Save starts, but a successful shipment insert always
    ''' overwrites it before any of those steps read it.
    ''' </summary>
    Public ECSShippingNo As Int32 = 0

    ''' <summary>
    ''' ID of the batch row that receives the shipping number; left at its default of 0, that update
    ''' targets ID 0.
    ''' </summary>
    Public BatchAutoID As Int32 = 0
    ''' <summary>
    ''' Overwritten by each package insert in Save, so after the loop it holds the last unit
    ''' returned. Several catch messages and the console line in SaveDocuments report this value,
    ''' not the unit being processed.
    ''' </summary>
    Public HandlingUnit As String = String.Empty

    Public strPlantID As String = String.Empty
    Public strPackageweight As String = String.Empty
    Public strLoginID As String = String.Empty
    Public strCustomerID As String = String.Empty
    Public strItemNumber As String = String.Empty

    ''' <summary>
    ''' Each field from here on carries one shipment value as text, filled by the caller before
    ''' Save. Most go unchanged into the shipment procedure parameter of the same name. The date,
    ''' login, weight and freight fields are converted first, and empty dates become NULL.
    ''' </summary>
    Public DELIVERY_NUM As String = String.Empty
    Public FEEDERSYSTEM_NAME As String = String.Empty
    Public CREATED_ON As String = String.Empty
    Public CARRIER_ID As String = String.Empty
    Public CARRIER_DESCRIPTION As String = String.Empty
    Public SERVICE_LEVEL_NAME As String = String.Empty
    Public THIRDPARTY_ACCOUNTNUM As String = String.Empty
    Public THIRDPARTY_ZIPCODE As String = String.Empty
    Public THIRDPARTY_COUNTRYCODE As String = String.Empty
    Public PO As String = String.Empty
    Public INVOICE As String = String.Empty
    Public REFERENCE As String = String.Empty
    Public REFERENCE1 As String = String.Empty
    Public REFERENCE2 As String = String.Empty
    Public CUSTOMEVALUE As String = String.Empty
    Public NOTES As String = String.Empty
    Public PAYMENT_TERM As String = String.Empty
    Public PAYMENT_CODE As String = String.Empty
    Public SHIPTO_COMPANY As String = String.Empty
    Public SHIPTO_CONTACT As String = String.Empty
    Public SHIPTO_ADDRESSLINE1 As String = String.Empty
    Public SHIPTO_ADDRESSLINE2 As String = String.Empty
    Public SHIPTO_ADDRESSLINE3 As String = String.Empty
    Public SHIPTO_CITY As String = String.Empty
    Public SHIPTO_STATE As String = String.Empty
    Public SHIPTO_COUNTRY As String = String.Empty
    Public SHIPTO_ZIPCODE As String = String.Empty
    Public SHIPTO_PHONE As String = String.Empty
    Public SHIPTO_FAX As String = String.Empty
    Public SHIPTO_EMAIL As String = String.Empty
    Public COMPANY_ID As String = String.Empty
    Public PLANT_ID As String = String.Empty
    Public SHIPFROM_COMPANY As String = String.Empty
    Public SHIPFROM_CONTACT As String = String.Empty
    Public SHIPFROM_ADDRESSLINE1 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE2 As String = String.Empty
    Public SHIPFROM_ADDRESSLINE3 As String = String.Empty
    Public SHIPFROM_CITY As String = String.Empty
    Public SHIPFROM_STATE As String = String.Empty
    Public SHIPFROM_COUNTRY As String = String.Empty
    Public SHIPFROM_ZIPCODE As String = String.Empty
    Public SHIPFROM_PHONE As String = String.Empty
    Public SHIPFROM_FAX As String = String.Empty
    Public SHIPFROM_EMAIL As String = String.Empty
    Public PAYER_COMPANY As String = String.Empty
    Public PAYER_CONTACT As String = String.Empty
    Public PAYER_ADDRESSLINE1 As String = String.Empty
    Public PAYER_ADDRESSLINE2 As String = String.Empty
    Public PAYER_ADDRESSLINE3 As String = String.Empty
    Public PAYER_CITY As String = String.Empty
    Public PAYER_STATE As String = String.Empty
    Public PAYER_COUNTRY As String = String.Empty
    Public PAYER_ZIPCODE As String = String.Empty
    Public PAYER_PHONE As String = String.Empty
    Public PAYER_FAX As String = String.Empty
    Public PAYER_EMAIL As String = String.Empty
    Public ACCOUNT_NUMBER As String = String.Empty
    Public COST_CENTER As String = String.Empty
    Public SALES_ORDER As String = String.Empty
    Public SHIP_PROCESSED_DATE As String = String.Empty
    Public SHIP_DATE As String = String.Empty
    Public USER_EMAIL As String = String.Empty
    Public LATITUDE As String = String.Empty
    Public LONGITUTE As String = String.Empty
    Public MODE_OF_TRASPORT As String = String.Empty
    Public FEEDERSYSTEM_ID As String = String.Empty
    Public PLANT_NAME As String = String.Empty
    Public CREATED_BY As String = String.Empty
    Public POD_DATETIME As String = String.Empty
    Public POD_SIGNATURE As String = String.Empty
    Public LOGIN_ID As String = String.Empty
    ''' <summary>
    ''' Read three times: plus one as each new package's weight, as the shipment total, and
    ''' unchanged as every package's weight in the final package update.
    ''' </summary>
    Public TOTAL_WEIGHT As String = String.Empty
    Public SUPPLIER_ID As String = String.Empty
    Public SHIPPER_COMPANY As String = String.Empty
    Public SHIPPER_CONTACT As String = String.Empty
    Public SHIPPER_ADDRESSLINE1 As String = String.Empty
    Public SHIPPER_ADDRESSLINE2 As String = String.Empty
    Public SHIPPER_ADDRESSLINE3 As String = String.Empty
    Public SHIPPER_CITY As String = String.Empty
    Public SHIPPER_STATE As String = String.Empty
    Public SHIPPER_COUNTRY As String = String.Empty
    Public SHIPPER_ZIPCODE As String = String.Empty
    Public SHIPPER_PHONE As String = String.Empty
    Public SHIPPER_FAX As String = String.Empty
    Public SHIPPER_EMAIL As String = String.Empty
    Public RoHS As String = String.Empty
    Public SHIPMENT_STATUS As String = String.Empty
    Public ACTIVE_SHIPMENT As String = String.Empty
    Public STATUS_CODE As String = String.Empty
    Public POD_STATUS As String = String.Empty
    ''' <summary>
    ''' This single tracking number goes to the shipment insert and the ship request update;
    ''' per-package numbers come from TRACKINGNUMS instead.
    ''' </summary>
    Public TRACKING_NUMBER As String = String.Empty
    Public PICKUPCONFORMATION_NUM As String = String.Empty
    ''' <summary>
    ''' Only the shipment insert reads this value; DISCOUNT_FREIGHT, by contrast, also becomes the
    ''' freight on every package and on the ship request.
    ''' </summary>
    Public PUBLISHED_FREIGHT As String = String.Empty
    Public DISCOUNT_FREIGHT As String = String.Empty
    Public ORDER_TYPE As String = String.Empty
    Public SUPPLIER_PLANTID As String = String.Empty
    Public DESCRIPTION As String = String.Empty
    ''' <summary>
    ''' Package count as integer text: Save creates this many packages, each holding one item of
    ''' strItemNumber with quantity 1.
    ''' </summary>
    Public QUANTITY As String = String.Empty
    ''' <summary>
    ''' Comma-separated tracking numbers, matched by position to the handling units Save creates, so
    ''' their order must follow package creation order.
    ''' </summary>
    Public TRACKINGNUMS As String = String.Empty
    ''' <summary>
    ''' Save inserts packages and items, then the shipment, and then uses the returned shipping
    ''' number to link the batch row, packages, ship request and documents. Most steps log and
    ''' continue on failure, but a failed shipment insert stops everything after it, is logged
    ''' and is thrown to the caller.
    ''' </summary>
    Sub Save()
        Console.WriteLine("Conection string in Save method")
        ' Collects, in creation order, the handling units whose items were saved; it later drives
        ' the per-package updates.
        Dim ArrHandlingUnit As String = String.Empty

        ' Sits outside any Try, so an empty or non-numeric QUANTITY throws here and leaves Save
        ' before anything is written or logged. For "3" the bound is 2 and the loop runs for i =
        ' 0, 1 and 2, giving three packages; "0" gives -1 and no packages at all.
        Dim QTYDIFFERENCE As Int32 = Convert.ToInt32(QUANTITY) - 1

        For i As Int32 = 0 To QTYDIFFERENCE


            Try

                Using cn As New SqlConnection(connectionstring)
                    Dim cmd As New SqlCommand()
                    If ISSupplier.ToUpper = "TRUE" Then
                        cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                    Else
                        cmd.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                    End If
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@OPERATION", "INSERTPACKAGE")
                    ' GetMAXPackID reads the current highest package ID on its own connection
                    ' before this one opens, and returns 0 when that lookup fails.
                    cmd.Parameters.AddWithValue("@ID", GetMAXPackID())
                    cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                    ' Convert.ToDecimal throws on an empty TOTAL_WEIGHT here, because the
                    ' empty-to-zero default is applied only after this loop. That exception is
                    ' caught below, and that package and its items are not created. For
                    ' TOTAL_WEIGHT "4.5" the package is inserted at 5.5.
                    cmd.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT) + 1)
                    cmd.Parameters.AddWithValue("@TOTAL_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)
                    cmd.Parameters.AddWithValue("@CUSTOMER_ID", COMPANY_ID)

                    ' The procedure reports the new package's handling unit through this
                    ' 50-character output parameter; it must be added before ExecuteNonQuery for
                    ' the value to come back.
                    Dim MAXHANDLING_UNIT_Output As New SqlParameter()
                    MAXHANDLING_UNIT_Output.ParameterName = "@MAXHANDLING_UNIT"
                    MAXHANDLING_UNIT_Output.SqlDbType = SqlDbType.NVarChar
                    MAXHANDLING_UNIT_Output.Size = 50

                    MAXHANDLING_UNIT_Output.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(MAXHANDLING_UNIT_Output)

                    cn.Open()
                    cmd.Connection = cn
                    cmd.ExecuteNonQuery()
                    ' If the procedure leaves the output NULL, DBNull converts to an empty string,
                    ' and the item insert below still runs with an empty handling unit.
                    HandlingUnit = MAXHANDLING_UNIT_Output.Value.ToString()

                    cn.Close()
                    WriteLOG("Handling Unit ID " & HandlingUnit.ToString())
                    Console.WriteLine("Package details saved and HAndling ID" & HandlingUnit)
                End Using
            Catch ex As Exception
                WriteLOG("Exception in saving Package details" & ex.Message.ToString())
                ' Skipping the item insert means this package never enters ArrHandlingUnit, so the
                ' later package updates leave it out.
                Continue For
            End Try
            Try

                Using cn As New SqlConnection(connectionstring)
                    Dim cmd As New SqlCommand()
                    If ISSupplier.ToUpper = "TRUE" Then
                        cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_PACK_DETAILS"
                    Else
                        cmd.CommandText = "USP_INSERT_XCARRIER_PACK_DETAILS"
                    End If
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@OPERATION", "INSERTPACKINGITEMS")
                    cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                    ' This depends on HandlingUnit being set by the package insert above, so the
                    ' two steps must keep this order. If that insert failed, this step is skipped.
                    cmd.Parameters.AddWithValue("@HANDLING_UNIT", HandlingUnit)
                    cmd.Parameters.AddWithValue("@ITEMNUM", strItemNumber)
                    cmd.Parameters.AddWithValue("@ITEM_DESCRIPTION", DESCRIPTION)
                    cmd.Parameters.AddWithValue("@TOTALITEM_QUANTITY", 1)
                    ' Every package carries exactly one item, so total, balance and partial
                    ' quantities are all fixed at 1.
                    cmd.Parameters.AddWithValue("@BALENCE_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@PARTIAL_QUANTITY", 1)
                    cmd.Parameters.AddWithValue("@LOGIN_ID", LOGIN_ID)

                    cn.Open()
                    cmd.Connection = cn
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Console.WriteLine("Done with saving packing items")
                    WriteLOG("Handling PackingItems Unit ID " & HandlingUnit.ToString())
                    ' A unit is added only after its item insert succeeds. For units H1 then H2
                    ' the list reads "H1,H2", and that order is what pairs them with TRACKINGNUMS
                    ' later.
                    If ArrHandlingUnit.Length = 0 Then
                        ArrHandlingUnit = HandlingUnit
                    Else
                        ArrHandlingUnit = ArrHandlingUnit & "," & HandlingUnit
                    End If

                End Using
            Catch ex As Exception
                WriteLOG("Exception in saving Package item details" & ex.Message.ToString())

            End Try
        Next


        ' Each follow-up step below has its own catch, so in practice only a failure in the
        ' shipment insert itself reaches the catch at the end of this block.
        Try

            Using cn As New SqlConnection(connectionstring)
                Dim cmd As New SqlCommand()
                If ISSupplier.ToUpper = "TRUE" Then
                    cmd.CommandText = "USP_CRUD_XCARRIER_SUPPLIER_BATCHSHIPMENTS_IN_ECS"
                Else
                    cmd.CommandText = "USP_CRUD_XCARRIER_BATCHSHIPMENTS_IN_ECS"
                End If

                cmd.CommandType = CommandType.StoredProcedure
                ' The shipment procedures take @OPERATIONS, while the package procedures take
                ' @OPERATION.
                cmd.Parameters.AddWithValue("@OPERATIONS", "INSERT")
                cmd.Parameters.AddWithValue("@DELIVERY_NUM", DELIVERY_NUM)
                cmd.Parameters.AddWithValue("@FEEDERSYSTEM_NAME", FEEDERSYSTEM_NAME)
                ' Empty dates are sent as NULL. Any other text is parsed with Convert.ToDateTime
                ' under the current culture, and unparsable text throws, which ends Save through
                ' the outer catch.
                If CREATED_ON.Length = 0 Then
                    cmd.Parameters.AddWithValue("@CREATED_ON", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@CREATED_ON", Convert.ToDateTime(CREATED_ON))

                End If
                cmd.Parameters.AddWithValue("@CARRIER_ID", CARRIER_ID)
                cmd.Parameters.AddWithValue("@CARRIER_DESCRIPTION", CARRIER_DESCRIPTION)
                cmd.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", SERVICE_LEVEL_NAME)
                cmd.Parameters.AddWithValue("@THIRDPARTY_ACCOUNTNUM", THIRDPARTY_ACCOUNTNUM)
                cmd.Parameters.AddWithValue("@THIRDPARTY_ZIPCODE", THIRDPARTY_ZIPCODE)
                cmd.Parameters.AddWithValue("@THIRDPARTY_COUNTRYCODE", THIRDPARTY_COUNTRYCODE)
                cmd.Parameters.AddWithValue("@PO", PO)
                cmd.Parameters.AddWithValue("@INVOICE", INVOICE)
                cmd.Parameters.AddWithValue("@REFERENCE", REFERENCE)
                cmd.Parameters.AddWithValue("@REFERENCE1", REFERENCE1)
                cmd.Parameters.AddWithValue("@REFERENCE2", REFERENCE2)
                cmd.Parameters.AddWithValue("@CUSTOMEVALUE", CUSTOMEVALUE)
                cmd.Parameters.AddWithValue("@NOTES", NOTES)
                cmd.Parameters.AddWithValue("@PAYMENT_TERM", PAYMENT_TERM)
                cmd.Parameters.AddWithValue("@PAYMENT_CODE", PAYMENT_CODE)
                cmd.Parameters.AddWithValue("@SHIPTO_COMPANY", SHIPTO_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPTO_CONTACT", SHIPTO_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE1", SHIPTO_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE2", SHIPTO_ADDRESSLINE2)
                cmd.Parameters.AddWithValue("@SHIPTO_ADDRESSLINE3", SHIPTO_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPTO_CITY", SHIPTO_CITY)
                cmd.Parameters.AddWithValue("@SHIPTO_STATE", SHIPTO_STATE)
                cmd.Parameters.AddWithValue("@SHIPTO_COUNTRY", SHIPTO_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPTO_ZIPCODE", SHIPTO_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPTO_PHONE", SHIPTO_PHONE)
                cmd.Parameters.AddWithValue("@SHIPTO_FAX", SHIPTO_FAX)
                cmd.Parameters.AddWithValue("@SHIPTO_EMAIL", SHIPTO_EMAIL)
                cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                cmd.Parameters.AddWithValue("@SHIPFROM_COMPANY", SHIPFROM_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPFROM_CONTACT", SHIPFROM_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE1", SHIPFROM_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE2", SHIPFROM_ADDRESSLINE2)
                cmd.Parameters.AddWithValue("@SHIPFROM_ADDRESSLINE3", SHIPFROM_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPFROM_CITY", SHIPFROM_CITY)
                cmd.Parameters.AddWithValue("@SHIPFROM_STATE", SHIPFROM_STATE)
                cmd.Parameters.AddWithValue("@SHIPFROM_COUNTRY", SHIPFROM_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPFROM_ZIPCODE", SHIPFROM_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPFROM_PHONE", SHIPFROM_PHONE)
                cmd.Parameters.AddWithValue("@SHIPFROM_FAX", SHIPFROM_FAX)
                cmd.Parameters.AddWithValue("@SHIPFROM_EMAIL", SHIPFROM_EMAIL)
                cmd.Parameters.AddWithValue("@PAYER_COMPANY", PAYER_COMPANY)
                cmd.Parameters.AddWithValue("@PAYER_CONTACT", PAYER_CONTACT)
                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE1", PAYER_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE2", PAYER_ADDRESSLINE2)
                cmd.Parameters.AddWithValue("@PAYER_ADDRESSLINE3", PAYER_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@PAYER_CITY", PAYER_CITY)
                cmd.Parameters.AddWithValue("@PAYER_STATE", PAYER_STATE)
                cmd.Parameters.AddWithValue("@PAYER_COUNTRY", PAYER_COUNTRY)
                cmd.Parameters.AddWithValue("@PAYER_ZIPCODE", PAYER_ZIPCODE)
                cmd.Parameters.AddWithValue("@PAYER_PHONE", PAYER_PHONE)
                cmd.Parameters.AddWithValue("@PAYER_FAX", PAYER_FAX)
                cmd.Parameters.AddWithValue("@PAYER_EMAIL", PAYER_EMAIL)
                cmd.Parameters.AddWithValue("@ACCOUNT_NUMBER", ACCOUNT_NUMBER)
                cmd.Parameters.AddWithValue("@COST_CENTER", COST_CENTER)
                cmd.Parameters.AddWithValue("@SALES_ORDER", SALES_ORDER)

                ' The processed date is taken from CREATED_ON, so it always matches @CREATED_ON.
                If CREATED_ON.Length = 0 Then
                    cmd.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@SHIP_PROCESSED_DATE", Convert.ToDateTime(CREATED_ON))

                End If
                If SHIP_DATE.Length = 0 Then
                    cmd.Parameters.AddWithValue("@SHIP_DATE", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@SHIP_DATE", Convert.ToDateTime(SHIP_DATE))

                End If

                cmd.Parameters.AddWithValue("@USER_EMAIL", USER_EMAIL)
                cmd.Parameters.AddWithValue("@LATITUDE", LATITUDE)
                cmd.Parameters.AddWithValue("@LONGITUTE", LONGITUTE)
                cmd.Parameters.AddWithValue("@MODE_OF_TRASPORT", MODE_OF_TRASPORT)
                cmd.Parameters.AddWithValue("@FEEDERSYSTEM_ID", FEEDERSYSTEM_ID)
                cmd.Parameters.AddWithValue("@PLANT_NAME", PLANT_NAME)
                cmd.Parameters.AddWithValue("@CREATED_BY", CREATED_BY)
                cmd.Parameters.AddWithValue("@ORDER_TYPE", ORDER_TYPE)

                If POD_DATETIME.Length = 0 Then
                    cmd.Parameters.AddWithValue("@POD_DATETIME", DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@POD_DATETIME", Convert.ToDateTime(POD_DATETIME))

                End If
                cmd.Parameters.AddWithValue("@POD_SIGNATURE", POD_SIGNATURE)


                ' VB converts the integer 0 to the string "0" here. The field itself is changed,
                ' so an instance reused for another Save keeps "0". The package inserts above
                ' already ran with the original empty value.
                If LOGIN_ID.Length = 0 Then
                    LOGIN_ID = 0
                End If
                cmd.Parameters.AddWithValue("@LOGIN_ID", Convert.ToInt32(LOGIN_ID))
                ' After this default, TOTAL_WEIGHT always parses when the package master update
                ' runs, since that update is reached only when this insert succeeds.
                If TOTAL_WEIGHT.Length = 0 Then
                    TOTAL_WEIGHT = 0
                End If
                cmd.Parameters.AddWithValue("@TOTAL_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                cmd.Parameters.AddWithValue("@SHIPPER_COMPANY", SHIPPER_COMPANY)
                cmd.Parameters.AddWithValue("@SHIPPER_CONTACT", SHIPPER_CONTACT)
                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE1", SHIPPER_ADDRESSLINE1)
                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE2", SHIPPER_ADDRESSLINE2)
                cmd.Parameters.AddWithValue("@SHIPPER_ADDRESSLINE3", SHIPPER_ADDRESSLINE3)
                cmd.Parameters.AddWithValue("@SHIPPER_CITY", SHIPPER_CITY)
                cmd.Parameters.AddWithValue("@SHIPPER_STATE", SHIPPER_STATE)
                cmd.Parameters.AddWithValue("@SHIPPER_COUNTRY", SHIPPER_COUNTRY)
                cmd.Parameters.AddWithValue("@SHIPPER_ZIPCODE", SHIPPER_ZIPCODE)
                cmd.Parameters.AddWithValue("@SHIPPER_PHONE", SHIPPER_PHONE)
                cmd.Parameters.AddWithValue("@SHIPPER_FAX", SHIPPER_FAX)
                cmd.Parameters.AddWithValue("@SHIPPER_EMAIL", SHIPPER_EMAIL)
                cmd.Parameters.AddWithValue("@RoHS", RoHS)
                cmd.Parameters.AddWithValue("@SHIPMENT_STATUS", SHIPMENT_STATUS)
                ' @ACTIVE_SHIPMENT always goes in as True and @PICKUPCONFORMATION_NUM as NULL,
                ' whatever the fields of those names hold.
                cmd.Parameters.AddWithValue("@ACTIVE_SHIPMENT", True)
                cmd.Parameters.AddWithValue("@STATUS_CODE", STATUS_CODE)
                cmd.Parameters.AddWithValue("@POD_STATUS", POD_STATUS)
                cmd.Parameters.AddWithValue("@TRACKING_NUMBER", TRACKING_NUMBER)
                cmd.Parameters.AddWithValue("@PICKUPCONFORMATION_NUM", DBNull.Value)

                ' Only the supplier procedure receives @SUPPLIER_ID, and its value comes from
                ' SUPPLIER_PLANTID.
                If ISSupplier.ToUpper = "TRUE" Then
                    cmd.Parameters.AddWithValue("@SUPPLIER_ID", SUPPLIER_PLANTID)
                End If


                ' Empty freight becomes "0" on the field itself, so the package and ship request
                ' updates later read the same defaulted value.
                If PUBLISHED_FREIGHT.Length = 0 Then
                    PUBLISHED_FREIGHT = 0
                End If

                If DISCOUNT_FREIGHT.Length = 0 Then
                    DISCOUNT_FREIGHT = 0
                End If

                ' Replace removes every "USD" in the string, not only the prefix. For example,
                ' "USD12.50" becomes "12.50". Any other currency text makes Convert.ToDecimal
                ' throw, which ends Save through the outer catch, so no shipment is saved.
                If PUBLISHED_FREIGHT.StartsWith("USD") Then
                    PUBLISHED_FREIGHT = PUBLISHED_FREIGHT.Replace("USD", "")
                End If
                If DISCOUNT_FREIGHT.StartsWith("USD") Then
                    DISCOUNT_FREIGHT = DISCOUNT_FREIGHT.Replace("USD", "")
                End If

                cmd.Parameters.AddWithValue("@PUBLISHED_FREIGHT", Convert.ToDecimal(PUBLISHED_FREIGHT))
                cmd.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))

                ' The procedure returns the new shipment's number through this integer output, and
                ' every later step keys on it.
                Dim SHIPPINGNUM_IDENTITY_Output As New SqlParameter()
                SHIPPINGNUM_IDENTITY_Output.ParameterName = "@SHIPPINGNUM_IDENTITY"
                SHIPPINGNUM_IDENTITY_Output.SqlDbType = SqlDbType.Int
                SHIPPINGNUM_IDENTITY_Output.Direction = ParameterDirection.Output
                cmd.Parameters.Add(SHIPPINGNUM_IDENTITY_Output)

                cn.Open()
                cmd.Connection = cn
                cmd.ExecuteNonQuery()
                ' CInt throws on DBNull if the procedure does not set the output. That also lands
                ' in the outer catch, and none of the follow-up steps run.
                ECSShippingNo = CInt(SHIPPINGNUM_IDENTITY_Output.Value)

                cn.Close()
                Console.WriteLine("Got the shipping number" & Convert.ToString(ECSShippingNo))
            End Using

            ' A shipping number of 0 or below skips every follow-up step with no log entry and no
            ' exception.
            If (ECSShippingNo > 0) Then


                Try
                    Using cn As New SqlConnection(connectionstring)
                        Dim cmd As New SqlCommand()
                        Dim sql As String = String.Empty
                        If ISSupplier.ToUpper = "TRUE" Then
                            ' Both values are integers, so the text holds only digits. For
                            ' shipping number 812 and BatchAutoID 45 the regular branch builds
                            ' "update XCARRIER_BATCH_SHIPMENTS set ECS_SHIPPINGNO='812'  where  ID
                            ' = 45".
                            sql = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS" & " set ECS_SHIPPINGNO='" & ECSShippingNo & "' " & " where " &
                    " ID = " & BatchAutoID & ""
                        Else
                            sql = "update XCARRIER_BATCH_SHIPMENTS" & " set ECS_SHIPPINGNO='" & ECSShippingNo & "' " & " where " &
                   " ID = " & BatchAutoID & ""
                        End If

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        cn.Open()
                        cmd.Connection = cn
                        ' The affected-row count is discarded, so an ID that matches no row leaves
                        ' no trace.
                        cmd.ExecuteNonQuery()
                        cn.Close()
                        Console.WriteLine("Updated shipping number " & Convert.ToString(ECSShippingNo) & " into Batch table on ID" & Convert.ToString(BatchAutoID))
                    End Using
                Catch ex As Exception
                    WriteLOG("Exception in update SupplierBatchshipments" & ex.Message.ToString())

                End Try

                ' One Try covers the whole loop, so a failed update stops the remaining packages,
                ' while the ones already updated keep their changes.
                Try

                    ' Split on an empty ArrHandlingUnit yields one empty entry, so when no package
                    ' was saved, one update still runs with an empty HANDLING_UNIT.
                    Dim HanArray As String() = ArrHandlingUnit.Split(New Char() {","c})
                    Dim TRACKINGNUM As String() = TRACKINGNUMS.Split(New Char() {","c})

                    ' A count mismatch is only logged. For units {H1,H2,H3} and numbers {T1,T2},
                    ' H3 gets an empty tracking number, and numbers beyond the unit count are
                    ' never used.
                    If HanArray.Length <> TRACKINGNUM.Length Then

                        WriteLOG("Tracking numbers and Handling IDs mismatch for  " & ArrHandlingUnit & " " & TRACKINGNUMS)
                    End If
                    WriteLOG("Handling Ids count for the shipment number " & Convert.ToString(ECSShippingNo) & " " & Convert.ToString(HanArray.Length))

                    Dim j As Int32 = 0
                    For Each HandlingUnitID As String In HanArray
                        Using cn As New SqlConnection(connectionstring)
                            Dim cmd As New SqlCommand()
                            Dim sql As String = String.Empty
                            Dim strTrackNum As String = String.Empty

                            ' An index past the end of TRACKINGNUM is swallowed here, leaving
                            ' strTrackNum empty for that package.
                            Try
                                strTrackNum = TRACKINGNUM(j)
                            Catch ex As Exception

                            End Try
                            If ISSupplier.ToUpper = "TRUE" Then

                                ' The shipping number is joined in as digits, and VB turns True
                                ' into the text "True" for AUTOPACKFLAG. Only the supplier table
                                ' also gets SUPPLIER_PLANT_ID.
                                sql = "UPDATE XCARRIER_SUPPLIER_PACKAGE_MASTER" & " SET SHIPPING_NUM=" & ECSShippingNo &
                                      ",DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT,TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT,LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "',SUPPLIER_PLANT_ID=@SUPPLIER_PLANT_ID  WHERE HANDLING_UNIT=@HANDLING_UNIT"
                                cmd.Parameters.AddWithValue("@SUPPLIER_PLANT_ID", SUPPLIER_PLANTID)
                                WriteLOG("update query " & sql)
                            Else

                                sql = "UPDATE XCARRIER_PACKAGE_MASTER" & " SET SHIPPING_NUM=" & ECSShippingNo &
                                   ",DELIVERY_NUM=@DELIVERY_NUM,PACKAGE_WEIGHT=@PACKAGE_WEIGHT,TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,DISCOUNT_FREIGHT=@DISCOUNT_FREIGHT,LTL_NOOFBOXES='" & 1 & "',AUTOPACKFLAG='" & True & "' WHERE HANDLING_UNIT=@HANDLING_UNIT"
                            End If
                            cmd.Parameters.AddWithValue("@DELIVERY_NUM", DELIVERY_NUM)
                            ' Each package receives the full TOTAL_WEIGHT, not a share of it. For
                            ' "4.5", every row goes from the 5.5 set at insert to 4.5.
                            cmd.Parameters.AddWithValue("@PACKAGE_WEIGHT", Convert.ToDecimal(TOTAL_WEIGHT))
                            cmd.Parameters.AddWithValue("@TRACKING_NUM", strTrackNum)
                            ' FREIGHT and DISCOUNT_FREIGHT both take DISCOUNT_FREIGHT. After the
                            ' USD strip, "USD12.50" sets both columns to 12.50 on every package.
                            cmd.Parameters.AddWithValue("@FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                            cmd.Parameters.AddWithValue("@DISCOUNT_FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                            cmd.Parameters.AddWithValue("@HANDLING_UNIT", HandlingUnitID)


                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = sql
                            cn.Open()
                            cmd.Connection = cn
                            cmd.ExecuteNonQuery()
                            cn.Close()

                            WriteLOG("Updating Track for Handling Id " & HandlingUnitID)
                            Console.WriteLine("Updated shipping number " & Convert.ToString(ECSShippingNo) & " into Package master table on ID" & HandlingUnitID)
                            Console.WriteLine("Packages query" & sql)

                        End Using

                        j = j + 1
                    Next

                Catch ex As Exception
                    ' The message reports the HandlingUnit field, which still holds the last unit
                    ' from the insert loop rather than the HandlingUnitID that failed.
                    WriteLOG("Error in Updating shipping number " & Convert.ToString(ECSShippingNo) & " into Package master table on ID" & Convert.ToString(HandlingUnit))

                End Try

                Try

                    Using cn As New SqlConnection(connectionstring)
                        Dim cmd As New SqlCommand()
                        Dim sql As String = String.Empty
                        ' The same ship request table serves both supplier and regular shipments.
                        ' The row is matched by DELIVERY_NUM and marked 'Shipped' with the single
                        ' TRACKING_NUMBER.
                        sql = "UPDATE   XCARRIER_SHIPREQUESTMASTER" & " SET TRACKING_NUM=@TRACKING_NUM,FREIGHT=@FREIGHT,STATUS='Shipped',UPDATED_BY=@UPDATED_BY,UPDATED_ON=@UPDATED_ON WHERE SHIPREQ_ID=@SHIPREQ_ID"
                        cmd.Parameters.AddWithValue("@TRACKING_NUM", TRACKING_NUMBER)
                        cmd.Parameters.AddWithValue("@FREIGHT", Convert.ToDecimal(DISCOUNT_FREIGHT))
                        cmd.Parameters.AddWithValue("@UPDATED_BY", CREATED_BY)
                        ' An empty CREATED_ON throws here, so the ship request stays unchanged
                        ' even though the shipment was saved with a NULL date; the catch below
                        ' logs it.
                        cmd.Parameters.AddWithValue("@UPDATED_ON", Convert.ToDateTime(CREATED_ON))
                        cmd.Parameters.AddWithValue("@SHIPREQ_ID", DELIVERY_NUM)

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        cn.Open()
                        cmd.Connection = cn
                        cmd.ExecuteNonQuery()
                        cn.Close()
                        Console.WriteLine("Updated Tracking number " & Convert.ToString(TRACKING_NUMBER) & " into XCARRIER_SHIPREQUESTMASTER  table on ID" & Convert.ToString(DELIVERY_NUM))
                    End Using
                Catch ex As Exception
                    WriteLOG("Error in Updating Tracking number " & Convert.ToString(TRACKING_NUMBER) & " into Package master table on ID" & Convert.ToString(DELIVERY_NUM))

                End Try
                ' Runs even when the three updates above failed, since each catches its own
                ' errors; it reads ECSShippingNo from the field.
                SaveDocuments(XMLForDocs)

            End If

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace. Packages and items already
            ' inserted by the loop remain in the database.
            WriteLOG("Exception in saving shipment " & DELIVERY_NUM & " " & ex.Message.ToString())
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Returns the highest ID in the supplier or regular package master table. The function's
    ''' return variable starts at 0, so 0 comes back on an empty table (max(ID) is NULL and GetInt32
    ''' throws on it) and on any connection or query error, each logged.
    ''' </summary>
    Public Function GetMAXPackID() As Int32

        Try
            Using cn As New SqlConnection(connectionstring)
                Dim sqlQuery As String = String.Empty

                If ISSupplier.ToUpper = "TRUE" Then
                    sqlQuery = "SELECT  max(ID) as PACKID FROM XCARRIER_SUPPLIER_PACKAGE_MASTER"
                Else
                    sqlQuery = "SELECT  max(ID) as PACKID FROM XCARRIER_PACKAGE_MASTER"
                End If
                Dim sqlCmd As New SqlCommand(sqlQuery, cn)
                sqlCmd.Connection = cn

                sqlCmd.CommandType = CommandType.Text

                cn.Open()

                Dim dr As SqlDataReader = sqlCmd.ExecuteReader()
                ' Always call Read before accessing data.
                If dr.HasRows Then
                    While dr.Read()
                        ' The aggregate query returns exactly one row, so this loop assigns once;
                        ' a non-integer ID column makes GetInt32 throw, which is handled as above.
                        GetMAXPackID = dr.GetInt32(0)
                    End While
                End If
                dr.Close()
                cn.Close()
            End Using
        Catch ex As Exception
            WriteLOG("Exception in get Max Id Function " & ex.Message.ToString())

        End Try
    End Function
    ''' <summary>
    ''' For each DOCUMENT element, inserts one document row and then one URL row for every
    ''' DOCUMENTURL inside it, all tagged with ECSShippingNo. Each document is handled in its own
    ''' Try, so a failure stops only that document.
    ''' </summary>
    Public Sub SaveDocuments(ByVal docResponse As XmlDocument)
        Try
            ' A Nothing XMLForDocs throws here into the empty catch at the end, so no documents
            ' are saved and nothing is logged.
            Dim docList As XmlNodeList = docResponse.GetElementsByTagName("DOCUMENT")
            ' GetElementsByTagName finds DOCUMENT elements at any depth, in document order; when
            ' there are none, nothing is written.
            For Each listElem As XmlElement In docList
                Try
                    Using cn As New SqlConnection(connectionstring)
                        Dim cmd As New SqlCommand()
                        Dim sql As String = String.Empty
                        If ISSupplier.ToUpper = "TRUE" Then
                            sql = "INSERT INTO [XCARRIER_SUPPLIER_SHIPMENT_DOCUMENTS] (PLANT_ID,COMPANY_ID,DELIVERY_NUM,SHIPPING_NUM,DOCUMENT_PROVIDER,DOCUMENT_TYPE,DESCRIPTION,NO_OF_DOCUMENTS) values (@PLANT_ID,@COMPANY_ID,@DELIVERY_NUM,@SHIPPING_NUM,@DOCUMENT_PROVIDER,@DOCUMENT_TYPE,@DESCRIPTION,@NO_OF_DOCUMENTS)"
                        Else
                            sql = "INSERT INTO [XCARRIER_SHIPMENT_DOCUMENTS] (PLANT_ID,COMPANY_ID,DELIVERY_NUM,SHIPPING_NUM,DOCUMENT_PROVIDER,DOCUMENT_TYPE,DESCRIPTION,NO_OF_DOCUMENTS) values (@PLANT_ID,@COMPANY_ID,@DELIVERY_NUM,@SHIPPING_NUM,@DOCUMENT_PROVIDER,@DOCUMENT_TYPE,@DESCRIPTION,@NO_OF_DOCUMENTS)"
                        End If
                        cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                        cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                        ' The delivery number is stored with a leading space, so "D100" is saved
                        ' as " D100".
                        cmd.Parameters.AddWithValue("@DELIVERY_NUM", " " & DELIVERY_NUM)
                        cmd.Parameters.AddWithValue("@SHIPPING_NUM", CStr(ECSShippingNo))
                        ' The element indexer returns the first child with that name, or Nothing
                        ' when it is missing. A missing child throws NullReferenceException into
                        ' the per-document catch, which skips this document's row and URLs while
                        ' later documents go on. The child names, including NUMBEROFFOCUMENTS,
                        ' must match the incoming XML exactly.
                        cmd.Parameters.AddWithValue("@DOCUMENT_PROVIDER", listElem("PROVIDER").InnerText)
                        cmd.Parameters.AddWithValue("@DOCUMENT_TYPE", listElem("DOCUMENTTYPE").InnerText)
                        cmd.Parameters.AddWithValue("@DESCRIPTION", listElem("DOCUMENTDESCRIPTION").InnerText)
                        cmd.Parameters.AddWithValue("@NO_OF_DOCUMENTS", listElem("NUMBEROFFOCUMENTS").InnerText)

                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = sql
                        cn.Open()
                        cmd.Connection = cn
                        cmd.ExecuteNonQuery()
                        cn.Close()
                        Console.WriteLine("Updated shipping number " & Convert.ToString(ECSShippingNo) & " into Documents table on ID" & Convert.ToString(HandlingUnit))
                    End Using


                    Dim xmlString As String
                    ' Wrapping the children in a DOC element gives LoadXml the single root it
                    ' requires when a document has several child elements; the search then covers
                    ' this document only.
                    xmlString = "<DOC>" & listElem.InnerXml & "</DOC>"
                    Dim xmlDoc As XmlDocument
                    xmlDoc = New XmlDocument()
                    xmlDoc.LoadXml(xmlString)
                    Dim docUrl As XmlNodeList = xmlDoc.GetElementsByTagName("DOCUMENTURL")
                    Dim DocUrlStr As String
                    ' Each URL row reuses its document's description. A failed URL insert leaves
                    ' the document row and earlier URL rows in place and skips the remaining URLs
                    ' of that document.
                    For Each urlElem As XmlElement In docUrl

                        Using cn As New SqlConnection(connectionstring)
                            Dim cmd As New SqlCommand()
                            DocUrlStr = urlElem.InnerText
                            Dim sql As String = String.Empty
                            If ISSupplier.ToUpper = "TRUE" Then

                                sql = "INSERT INTO XCARRIER_SUPPLIER_SHIPMENT_DOCUMENT_URLS(SHIPPING_NUM,DOCUMENT_URL,PLANT_ID,COMPANY_ID,DESCRIPTION) values(@SHIPPING_NUM,@DOCUMENT_URL,@PLANT_ID,@COMPANY_ID,@DESCRIPTION)"
                            Else
                                sql = "INSERT INTO XCARRIER_SHIPMENT_DOCUMENT_URLS(SHIPPING_NUM,DOCUMENT_URL,PLANT_ID,COMPANY_ID,DESCRIPTION) values(@SHIPPING_NUM,@DOCUMENT_URL,@PLANT_ID,@COMPANY_ID,@DESCRIPTION)"
                            End If
                            cmd.Parameters.AddWithValue("@SHIPPING_NUM", CStr(ECSShippingNo))
                            cmd.Parameters.AddWithValue("@DOCUMENT_URL", DocUrlStr)
                            cmd.Parameters.AddWithValue("@PLANT_ID", PLANT_ID)
                            cmd.Parameters.AddWithValue("@COMPANY_ID", COMPANY_ID)
                            cmd.Parameters.AddWithValue("@DESCRIPTION", listElem("DOCUMENTDESCRIPTION").InnerText)

                            cmd.CommandType = CommandType.Text
                            cmd.CommandText = sql
                            cn.Open()
                            cmd.Connection = cn
                            cmd.ExecuteNonQuery()
                            cn.Close()

                        End Using
                    Next
                Catch ex As Exception
                    ' The message text is the same as the package update's, with HandlingUnit as
                    ' the ID, so the document in error is not named.
                    WriteLOG("Error in Updating shipping number " & Convert.ToString(ECSShippingNo) & " into Package master table on ID" & Convert.ToString(HandlingUnit))

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends each message as one line, with no timestamp, to a fixed file. OpenTextFileWriter in
    ''' append mode creates the file when it is absent.
    ''' </summary>
    Public Sub WriteLOG(ByVal strLogText As String)
        Try
            Dim fileName As String = "C:\Shipping\ECS\BatchShipLog.txt"
            Dim objWriter As System.IO.StreamWriter
            objWriter = My.Computer.FileSystem.OpenTextFileWriter(fileName, True)
            objWriter.WriteLine(strLogText)
            objWriter.Close()
        Catch ex As Exception
            ' A missing folder or a locked file ends up here, so a logging failure goes only to
            ' the console and never interrupts the caller.
            Console.WriteLine("Exception in writing log" & ex.Message.ToString())
        End Try
    End Sub


End Class

' Runs one shipment batch described by an XML document. It reads batch settings from the document,
' loads the ship-from address and UPS account from the database, and gets the batch's shipment
' rows from a stored procedure. It then starts one worker thread per row, handing each row to the
' FedEx or UPS processing class. The caller must set connectionstring and xml before calling
' statBatch. IsSupplier, read from the document, then selects supplier or company tables in every
' query, including UpdateErrorInfo, which records rows whose service level cannot be found.
Imports System.Data.SqlClient
Imports System.Threading


Public Class Batch
    ''' <summary>
    ''' Overwritten by statBatch from the SHIPPINGENGINE_URL tag and passed to every worker.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Must be set before statBatch or UpdateErrorInfo; every query opens its own connection with
    ''' it.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Batch request document; statBatch reads its tags by name and uses the first match of each.
    ''' </summary>
    Public xml As New Xml.XmlDocument

    ''' <summary>
    ''' Filled once per batch from the first plant-location row and handed to every FedEx and UPS
    ''' worker.
    ''' </summary>
    Private plantadd As New PLANTADDRESS
    Private accountobj As New Accounts
    Private shipviaobj As New SHIPVIA
    Private objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Holds the ISSUPPIER tag text; "TRUE" in any case selects supplier tables, anything else,
    ''' including empty, selects company tables.
    ''' </summary>
    Private IsSupplier As String = String.Empty
    ''' <summary>
    ''' Works in fixed order: document settings, plant address, UPS account, shipment rows, then one
    ''' thread per row. A failure outside the row loop ends the batch through the outer Catch with
    ''' only a console line. A failure inside one row is swallowed by that row's Catch, and the loop
    ''' goes on.
    ''' </summary>
    Public Sub statBatch()
        Dim Currentbatchid As String = String.Empty
        Dim PLANTID As String = String.Empty
        Dim autoid As String = String.Empty
        Dim CARRIER_ID As String = String.Empty
        Dim SUPPLIER_PLANTID As String = String.Empty
        Dim SHIPDATE As String = String.Empty
        Dim SHIPTIME As String = String.Empty
        Console.WriteLine("Connection string is " & HidePassword(connectionstring))
        Try
            ' The tags are read in this order inside one Try, so a missing tag leaves it and every
            ' later value empty while the method carries on.
            Currentbatchid = xml.GetElementsByTagName("BATCHID")(0).InnerText.Trim
            PLANTID = xml.GetElementsByTagName("PLANTID")(0).InnerText
            shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText
            IsSupplier = xml.GetElementsByTagName("ISSUPPIER")(0).InnerText
            SUPPLIER_PLANTID = xml.GetElementsByTagName("SUPPLIER_PLANTID")(0).InnerText
            autoid = xml.GetElementsByTagName("AUTOID")(0).InnerText
            SHIPDATE = xml.GetElementsByTagName("SHIPDATE")(0).InnerText
            SHIPTIME = xml.GetElementsByTagName("SHIPTIME")(0).InnerText
        Catch ex As Exception
            Console.WriteLine("exception in getting batch,plantid,shipping url " & ex.Message.ToString)
        End Try

        Try
            Dim strQuery As String = String.Empty
            Dim adapter As New SqlDataAdapter
            Dim ds As New DataSet()
            Dim dsServiceLevel As New DataSet()
            If IsSupplier.ToUpper = "TRUE" Then
                strQuery = "SELECT company_name as COMPANY,CONTACT,ADDRESS_LINE1,ADDRESS_LINE2,CITY,STATE,COUNTRY,ZIPCODE,PHONE,EMAIL FROM [dbo].XCARRIER_SUPPLIER_LOCATION WHERE PLANT_ID=@PLANT_ID AND ACTIVE_PLANT='TRUE' AND SUPPLIER_PLANT_ID=@SUPPLIER_PLANT_ID"
            Else
                strQuery = "select * from xcarrier_location where PLANT_ID=@PLANT_ID"
            End If
            Using sqlConnToFetchShipments As New SqlConnection(connectionstring)
                adapter = New SqlDataAdapter(strQuery, sqlConnToFetchShipments)
                adapter.SelectCommand.Parameters.AddWithValue("@PLANT_ID", PLANTID)
                ' Both parameters are added for either query; @SUPPLIER_PLANT_ID only takes part
                ' in the supplier query.
                adapter.SelectCommand.Parameters.AddWithValue("@SUPPLIER_PLANT_ID", SUPPLIER_PLANTID)
                adapter.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then

                    ' Each column is copied in its own Try, so a missing column or a value that
                    ' cannot convert, such as DBNull, leaves just that field unset.
                    Try
                        plantadd.company = ds.Tables(0).Rows(0)("COMPANY")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.contact = ds.Tables(0).Rows(0)("CONTACT")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.streetAddress1 = ds.Tables(0).Rows(0)("ADDRESS_LINE1")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.streetAddress2 = ds.Tables(0).Rows(0)("ADDRESS_LINE2")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.city = ds.Tables(0).Rows(0)("CITY")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.state = ds.Tables(0).Rows(0)("STATE")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.country = ds.Tables(0).Rows(0)("COUNTRY")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.zipcode = ds.Tables(0).Rows(0)("ZIPCODE")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.Phone = ds.Tables(0).Rows(0)("PHONE")
                    Catch ex As Exception
                    End Try
                    Try
                        plantadd.email = ds.Tables(0).Rows(0)("EMAIL")
                    Catch ex As Exception
                    End Try

                End If
            End Using
            Console.WriteLine("Query to get plant information" & strQuery)
            Console.WriteLine("Plant info" & ds.Tables(0).Rows.Count.ToString)
            ' Reading Rows(0) needs at least one plant row; with none it throws and the outer
            ' Catch ends the batch.
            Console.WriteLine("Company info" & ds.Tables(0).Rows(0)("COMPANY").ToString)


            ' The UPS account is looked up for every batch, even one with only FedEx rows.
            ' @PLANT_ID is given SUPPLIER_PLANTID here, not PLANTID.
            strQuery = "SELECT ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_CONFIRM,CARRIERID,URL_ACCEPT FROM XCARRIER_SUPPLIER_CARRIER WHERE PLANT_ID=@PLANT_ID  AND CARRIER = 'UPS'"

            Console.WriteLine("UPS account number query - " & strQuery)

            Using sqlConnToFetchShipments As New SqlConnection(connectionstring)
                adapter = New SqlDataAdapter(strQuery, sqlConnToFetchShipments)
                adapter.SelectCommand.Parameters.AddWithValue("@PLANT_ID", SUPPLIER_PLANTID)
                ds = New DataSet
                adapter.Fill(ds)
                If ds.Tables(0).Rows.Count > 0 Then
                    Try
                        accountobj.UPSAccount = ds.Tables(0).Rows(0)("ACCOUNT_NUMBER")
                    Catch ex As Exception

                    End Try
                    Try
                        accountobj.UPSUserid = ds.Tables(0).Rows(0)("USER_ID")
                    Catch ex As Exception

                    End Try
                    Try
                        accountobj.UPSPassword = ds.Tables(0).Rows(0)("PASSWORD")
                    Catch ex As Exception

                    End Try


                    Try
                        ' URL_ACCEPT, not URL_CONFIRM, becomes the UPS URL handed to workers.
                        accountobj.UPSURL = ds.Tables(0).Rows(0)("URL_ACCEPT")
                    Catch ex As Exception

                    End Try
                    ' Unlike the fields above, this read is unguarded, so a missing or null
                    ' CARRIERID ends the batch through the outer Catch.
                    CARRIER_ID = ds.Tables(0).Rows(0)("CARRIERID")

                End If
            End Using

            Dim cmd As New SqlCommand
            Dim ds4 As New DataSet
            Dim adp As SqlDataAdapter

            ' These tags are read outside the first Try, so any missing one throws here and ends
            ' the batch.
            Dim Operation As String = xml.GetElementsByTagName("OPERATION")(0).InnerText.Trim
            Dim BatchDescription As String = xml.GetElementsByTagName("BATCHDESC")(0).InnerText.Trim
            Dim BatchSource As String = xml.GetElementsByTagName("BATCHSRC")(0).InnerText.Trim
            Dim Carrier As String = xml.GetElementsByTagName("CARRIER")(0).InnerText.Trim
            Dim FromDate As String = xml.GetElementsByTagName("FROMDATE")(0).InnerText.Trim
            Dim ToDate As String = xml.GetElementsByTagName("TODATE")(0).InnerText.Trim
            Dim Status As String = xml.GetElementsByTagName("STATUS")(0).InnerText.Trim

            ' The connection is never opened explicitly; SqlDataAdapter.Fill opens and closes it
            ' itself.
            Using sqlConnToFetchShipments As New SqlConnection(connectionstring)
                cmd.CommandType = CommandType.StoredProcedure
                If IsSupplier.ToUpper = "TRUE" Then
                    ' Run Batch for Supplier
                    cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
                    ' Optional parameters are sent only when their value is non-empty; empty ones
                    ' are left out of the procedure call.
                    If SUPPLIER_PLANTID.Length > 0 Then cmd.Parameters.AddWithValue("@SUPPLIER_PLANT_ID", SUPPLIER_PLANTID)
                Else
                    ' Run Batch for Company
                    cmd.CommandText = "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
                End If

                cmd.Connection = sqlConnToFetchShipments

                If PLANTID.Length > 0 Then cmd.Parameters.AddWithValue("@PLANT_ID", PLANTID)
                ' The dates are widened to whole days: a FROMDATE of d is sent as "d 00:00:00.000"
                ' and a TODATE of d as "d 23:59:59.000", so the range runs from the first to the
                ' last second of both end days.
                If FromDate.Length > 0 Then cmd.Parameters.AddWithValue("@FROMDATE", FromDate & " 00:00:00.000")
                If ToDate.Length > 0 Then cmd.Parameters.AddWithValue("@TODATE", ToDate & " 23:59:59.000")

                ' BATCHID only decides whether the parameter is sent; its value is the AUTOID tag.
                ' The later service-level lookups use BATCHID itself.
                If Currentbatchid.Length > 0 Then cmd.Parameters.AddWithValue("@BATCH_ID", autoid)
                If BatchDescription.Length > 0 Then cmd.Parameters.AddWithValue("@BATCH_DESC", BatchDescription)
                If Carrier.Length > 0 Then cmd.Parameters.AddWithValue("@CARRIER", Carrier)
                If BatchSource.Length > 0 Then cmd.Parameters.AddWithValue("@BATCH_SOURCE", BatchSource)

                ' STATUS and OPERATION are fixed values, whatever the document's STATUS and
                ' OPERATION tags hold.
                cmd.Parameters.AddWithValue("@STATUS", "Open")
                cmd.Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")

                adp = New SqlDataAdapter(cmd)


                adp.Fill(ds4)
                ds = ds4
            End Using

            ' This reads the first row before the count check below, so an empty result throws
            ' here and the outer Catch ends the batch.
            Dim ShipdateForError As String = ds.Tables(0).Rows(0)("SHIPDATE")
            Console.WriteLine("The total number of records to process are - " & ds.Tables(0).Rows.Count.ToString)
            If ds.Tables(0).Rows.Count > 0 Then

                Dim shipmentThread() As System.Threading.ThreadStart
                Dim workerThread() As System.Threading.Thread
                ' VB arrays take an upper bound, so each array gets Rows.Count + 1 slots, indexed
                ' by row number. Slots of rows that start no thread stay Nothing.
                ReDim Preserve shipmentThread(ds.Tables(0).Rows.Count)
                ReDim Preserve workerThread(ds.Tables(0).Rows.Count)
                Dim joinStart As Integer = 0
                ' ithreadcount and joinStart are shared by FedEx and UPS rows, so each carrier's
                ' join check counts threads started for both.
                Dim ithreadcount As Integer = 1
                For i = 0 To ds.Tables(0).Rows.Count - 1

                    ' Each row has its own Try, so a failure skips only that row. Every row, even
                    ' one that starts no thread, first waits 3 seconds, so n rows take at least 3n
                    ' seconds.
                    Try
                        '*********** Added Code for creating Service code ********'
                        Thread.Sleep(3000)
                        Dim Error_Message As String = String.Empty
                        Dim Carriername As String = String.Empty
                        Dim Carrierservice As String = String.Empty
                        Dim ServiceCode As String = String.Empty
                        ' LID is never assigned, so the FedEx worker's ID is always empty.
                        Dim LID As String = String.Empty

                        Carriername = ds.Tables(0).Rows(i)("CARRIER").ToString
                        Carrierservice = ds.Tables(0).Rows(i)("SERVICE").ToString

                        ' The service level is matched on the row's carrier and service name,
                        ' within the company that owns the batch. That company is found through
                        ' the supplier or company batch table by BATCHID.
                        Try
                            If IsSupplier.ToUpper = "TRUE" Then
                                strQuery = "select distinct CARRIERID,CARRIER,SERVICE_LEVEL_NAME as SERVICELEVEL_NAME,SERVICE_LEVEL_CODE from XCARRIER_SERVICELEVEL where  COMPANY_ID=(select top 1 CUSTOMER_ID from xcarrier_supplier_batch where BATCH_ID=@BATCH_ID)and CARRIER=@CARRIER and SERVICE_LEVEL_NAME=@SERVICE_LEVEL_NAME"
                            Else
                                strQuery = "select distinct CARRIERID,CARRIER,SERVICE_LEVEL_NAME as SERVICELEVEL_NAME,SERVICE_LEVEL_CODE from XCARRIER_SERVICELEVEL where  COMPANY_ID=(select top 1 CUSTOMER_ID from xcarrier_batch where BATCH_ID=@BATCH_ID)and CARRIER=@CARRIER and SERVICE_LEVEL_NAME=@SERVICE_LEVEL_NAME"
                            End If

                            Console.WriteLine("Query for Gtting Service level - " & strQuery)

                            Using sqlConnToFetchShipments As New SqlConnection(connectionstring)
                                adapter = New SqlDataAdapter(strQuery, sqlConnToFetchShipments)
                                adapter.SelectCommand.Parameters.AddWithValue("@BATCH_ID", Currentbatchid)
                                adapter.SelectCommand.Parameters.AddWithValue("@CARRIER", ds.Tables(0).Rows(i)("CARRIER").ToString)
                                adapter.SelectCommand.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", ds.Tables(0).Rows(i)("SERVICE").ToString)
                                dsServiceLevel = New DataSet()
                                adapter.Fill(dsServiceLevel)
                            End Using

                        Catch ex As Exception

                        End Try


                        If dsServiceLevel.Tables(0).Rows.Count = 0 Then
                            Error_Message = "Unable to get service level code"
                            ' The error is written against the row's ID column in the table
                            ' IsSupplier selects.
                            UpdateErrorInfo(ds.Tables(0).Rows(i)("ID").ToString, Error_Message)
                        ElseIf Carriername.ToUpper.StartsWith("FEDEX") Then
                            Console.WriteLine("Entered in FedEx carrier condition")
                            Dim fxp As New WMS_FEDEX
                            fxp.d = ds.Tables(0).Rows(i)
                            ' Only the first matching service-level row is passed to the worker.
                            fxp.s = dsServiceLevel.Tables(0).Rows(0)
                            fxp.service = Carrierservice
                            fxp.plant = plantadd
                            fxp.account = accountobj

                            fxp.ID = LID
                            fxp.fbatchid = Currentbatchid
                            fxp.fPLANTID = PLANTID
                            fxp.connectionstring = connectionstring
                            fxp.shippingurl = shippingurl
                            fxp.IsSupplier = IsSupplier
                            fxp.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            fxp.CARRIER_ID = CARRIER_ID
                            fxp.SHIPDATE = SHIPDATE
                            fxp.SHIPTIME = SHIPTIME
                            ' Each row gets its own worker object, so row data is separate per
                            ' thread. Plant, account and the batch settings carry the same values
                            ' for every worker.
                            shipmentThread(i) = New Threading.ThreadStart(AddressOf fxp.processShipment_SOAP)
                            workerThread(i) = New System.Threading.Thread(shipmentThread(i))
                            workerThread(i).Start()
                            Console.WriteLine("FedEX thread count" & ithreadcount & " at ID -" & ds.Tables(0).Rows(i)("ID").ToString)
                            ithreadcount = ithreadcount + 1
                            ' The counter starts at 1, so this fires after the 999th, 1999th and
                            ' later started thread, counting UPS threads too.
                            If ithreadcount Mod 1000 = 0 Then

                                ' The loop waits for the 26 thread slots starting at
                                ' joinStart. A slot that holds Nothing throws on Join and is
                                ' skipped by the empty Catch.
                                For threadno As Integer = joinStart To joinStart + 25
                                    Try
                                        workerThread(threadno).Join()
                                    Catch ex As Exception

                                    End Try

                                Next
                                ' The window moves by 1000 while only 26 slots are joined. Most
                                ' threads are never waited on here, and the join only pauses
                                ' thread creation.
                                joinStart = joinStart + 1000

                            End If
                        ElseIf Carriername.ToUpper.StartsWith("UPS") Then
                            Console.WriteLine("Entered in UPS carrier condition")
                            Dim ups As New UPS_Process
                            ups.d = ds.Tables(0).Rows(i)
                            ups.s = dsServiceLevel.Tables(0).Rows(0)
                            ups.service = Carrierservice
                            ups.plant = plantadd
                            ups.account = accountobj
                            ups.connectionstring = connectionstring
                            ups.shippingurl = shippingurl
                            ups.ubatchid = Currentbatchid
                            ups.uPLANTID = PLANTID
                            ups.IsSupplier = IsSupplier
                            ups.SUPPLIER_PLANTID = SUPPLIER_PLANTID
                            ups.CARRIER_ID = CARRIER_ID
                            ups.SHIPDATE = SHIPDATE
                            ups.SHIPTIME = SHIPTIME
                            shipmentThread(i) = New Threading.ThreadStart(AddressOf ups.processUPSRequest)
                            workerThread(i) = New System.Threading.Thread(shipmentThread(i))
                            workerThread(i).Start()
                            Console.WriteLine("UPS thread count" & ithreadcount & " at ID -" & ds.Tables(0).Rows(i)("ID").ToString & " and delivery number " & ds.Tables(0).Rows(i)("REQUESTNO").ToString)

                            ithreadcount = ithreadcount + 1
                            ' Fires after every 50th started thread, counting from 1. With only
                            ' UPS rows, row 48 starts the 49th thread and raises the counter to
                            ' 50, so the loop waits on slots 0 to 25. After row 98 it waits on
                            ' slots 50 to 75.
                            If ithreadcount Mod 50 = 0 Then

                                For ik As Integer = joinStart To joinStart + 25
                                    Try
                                        ' As in the FedEx branch, a slot that is Nothing or past
                                        ' the array's end throws and is skipped.
                                        workerThread(ik).Join()
                                    Catch ex As Exception

                                    End Try

                                Next
                                joinStart = joinStart + 50
                            End If

                        End If
                    Catch ex As Exception

                    End Try
                Next

            Else
            End If

        Catch ex As Exception
            ' Threads already started keep running after this Catch or the normal end, since the
            ' method never waits for all of them.
            Console.WriteLine("Error in batch " & Currentbatchid & " - " & ex.Message.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Writes strErrorMessage into ERROR_DESC for one shipment row. The target table comes from the
    ''' IsSupplier field, so the call must follow statBatch's reading of the document; otherwise the
    ''' company table is used. Exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Sub UpdateErrorInfo(ByVal ID As String, ByVal strErrorMessage As String)
        Dim strsql As String = String.Empty
        Using sqlConnToUpdate As New SqlConnection(connectionstring)
            ' A supplier batch's rows are in XCARRIER_SUPPLIER_BATCH_SHIPMENTS, a company
            ' batch's in XCARRIER_BATCH_SHIPMENTS.
            If IsSupplier.ToUpper = "TRUE" Then
                strsql = "update XCARRIER_SUPPLIER_BATCH_SHIPMENTS set ERROR_DESC=@ERROR_DESC  where ID=@ID "
            Else
                strsql = "update XCARRIER_BATCH_SHIPMENTS set ERROR_DESC=@ERROR_DESC  where ID=@ID "
            End If
            sqlConnToUpdate.Open()
            Dim cmdUpdateLocation As New SqlCommand(strsql, sqlConnToUpdate)
            ' Nothing arguments become empty strings, so both parameters always carry a value.
            cmdUpdateLocation.Parameters.AddWithValue("@ERROR_DESC", If(strErrorMessage, String.Empty))
            cmdUpdateLocation.Parameters.AddWithValue("@ID", If(ID, String.Empty))
            cmdUpdateLocation.ExecuteNonQuery()
            sqlConnToUpdate.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Masks a connection string's password for logging: the string is parsed, a non-empty password
    ''' becomes "*****", and the rebuilt string is returned.
    ''' </summary>
    Private Function HidePassword(ByVal value As String) As String
        Try
            Dim builder As New SqlConnectionStringBuilder(value)
            If builder.Password.Length > 0 Then builder.Password = "*****"
            Return builder.ConnectionString
        Catch ex As Exception
            ' A string that cannot be parsed yields an empty result, so the raw text is never
            ' printed.
            Return String.Empty
        End Try
    End Function

End Class

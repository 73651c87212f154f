' Reads a batch-cancel request from an XML document, finds the shipped rows for that batch through
' a stored procedure, and voids each row's shipment with a FedEx or UPS processor. The caller sets
' connectionstring and loads xml, then calls statBatchCancel. The supplier plant's UPS credentials
' are read first into one shared Accounts object. That object and the plant address object are
' handed to every processor built in the row loop. PLANTADDRESS is a plain holder of address
' strings.
Imports System.Xml
Imports System.Data.SqlClient

Public Class BatchCancel
    ''' <summary>
    ''' Replaced by the SHIPPINGENGINE_URL element each time statBatchCancel runs, then copied into
    ''' every carrier processor.
    ''' </summary>
    Public shippingurl As String = ""
    ''' <summary>
    ''' Used for every connection opened in statBatchCancel, so it must be set before the call.
    ''' </summary>
    Public connectionstring As String = ""
    ''' <summary>
    ''' Must already hold the request before statBatchCancel is called; each value is taken from the
    ''' first element with the matching tag name.
    ''' </summary>
    Public xml As New XmlDocument()
    Private plantadd As New PLANTADDRESS
    ''' <summary>
    ''' A single instance filled with UPS credentials and passed to both FedEx and UPS processors,
    ''' so values from an earlier call stay if a later lookup finds no row.
    ''' </summary>
    Private accountobj As New Accounts
    Private shipviaobj As New SHIPVIA
    Private objSaveShipment As New SaveShipment
    ''' <summary>
    ''' Loads the supplier's UPS credentials, fetches the shipped rows for the batch, and voids each
    ''' FedEx or UPS shipment. Errors after the settings are read are printed, not thrown.
    ''' </summary>
    Public Sub statBatchCancel()
        Dim dbtable As DataSet
        Dim strQuery As String
        Dim da As SqlDataAdapter

        Dim BATCHID As String
        Dim PLANTID As String
        Dim ISSUPPIER As String
        Dim AUTOID As String
        Dim SUPPLIERPLANTID As String

        ' These reads sit outside the Try, so a missing element throws to the caller instead of
        ' being caught and printed like the errors below. Only BATCHID is trimmed here.
        BATCHID = xml.GetElementsByTagName("BATCHID")(0).InnerText().Trim()
        PLANTID = xml.GetElementsByTagName("PLANTID")(0).InnerText()
        shippingurl = xml.GetElementsByTagName("SHIPPINGENGINE_URL")(0).InnerText()
        ISSUPPIER = xml.GetElementsByTagName("ISSUPPIER")(0).InnerText()
        SUPPLIERPLANTID = xml.GetElementsByTagName("SUPPLIER_PLANTID")(0).InnerText()
        AUTOID = xml.GetElementsByTagName("AUTOID")(0).InnerText()
        Dim TODATE As String
        Dim shipdater, oper, batdesc, batsrc, carrier, fromdate, status As String
        Dim cmd As SqlCommand
        Dim dss As DataSet
        Try
            strQuery = String.Empty
            dbtable = New DataSet
            da = New SqlDataAdapter
            Using sqlconn0 As New SqlConnection(connectionstring)
                ' Credentials come from the supplier plant, not PLANTID. Only the first matching
                ' UPS row is used.
                strQuery = "SELECT ACCOUNT_NUMBER,USER_ID,PASSWORD,URL_CONFIRM,CARRIERID,URL_ACCEPT,URLVOID FROM XCARRIER_SUPPLIER_CARRIER WHERE PLANT_ID=@PLANT_ID  AND CARRIER = 'UPS'"
                da = New SqlDataAdapter(strQuery, sqlconn0)
                da.SelectCommand.Parameters.AddWithValue("@PLANT_ID", SUPPLIERPLANTID)
                dbtable = New DataSet
                da.Fill(dbtable)
            End Using
            If dbtable.Tables(0).Rows.Count > 0 Then
                ' Each field has its own Try because CStr throws on a DBNull. A null column leaves
                ' that property unchanged without stopping the others.
                Try
                    accountobj.UPSAccount = CStr(dbtable.Tables(0).Rows(0)("ACCOUNT_NUMBER"))
                Catch ex As Exception
                End Try
                Try
                    accountobj.UPSUserid = CStr(dbtable.Tables(0).Rows(0)("USER_ID"))
                Catch ex As Exception
                End Try
                Try
                    accountobj.UPSPassword = CStr(dbtable.Tables(0).Rows(0)("PASSWORD"))
                Catch ex As Exception
                End Try
                Try
                    accountobj.UPSURL = CStr(dbtable.Tables(0).Rows(0)("URLVOID"))
                Catch ex As Exception
                End Try
                dbtable.Clear()
            End If

            cmd = New SqlCommand
            dss = New DataSet
            ' These reads are inside the outer Try, so a missing element here is printed rather
            ' than thrown.
            oper = xml.GetElementsByTagName("OPERATION")(0).InnerText().Trim()
            batdesc = xml.GetElementsByTagName("BATCHDESC")(0).InnerText().Trim()
            batsrc = xml.GetElementsByTagName("BATCHSRC")(0).InnerText().Trim()
            carrier = xml.GetElementsByTagName("CARRIER")(0).InnerText().Trim()
            fromdate = xml.GetElementsByTagName("FROMDATE")(0).InnerText().Trim()
            TODATE = xml.GetElementsByTagName("TODATE")(0).InnerText().Trim()
            status = xml.GetElementsByTagName("STATUS")(0).InnerText().Trim()
            Using sqlconn As New SqlConnection(connectionstring)
                cmd.CommandType = CommandType.StoredProcedure
                ' The comparison ignores case, so "true" or "True" picks the supplier procedure.
                ' Any other value, including empty, picks the standard one.
                If (Not ISSUPPIER.ToUpper = "TRUE") Then
                    cmd.CommandText = "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA"
                Else
                    cmd.CommandText = "USP_INSERT_XCARRIER_SUPPLIER_BATCH_SHIPMENT_DATA"
                End If
                ' An optional filter is added only when its value is non-empty. Otherwise the
                ' parameter is left out of the call.
                If PLANTID.Length > 0 Then
                    cmd.Parameters.AddWithValue("@PLANT_ID", PLANTID)
                End If
                If fromdate.Length > 0 Then
                    ' Widens the dates to whole days: a FROMDATE of D is sent as "D 00:00:00.000"
                    ' and a TODATE of E as "E 23:59:59.000".
                    cmd.Parameters.AddWithValue("@FROMDATE", fromdate & " 00:00:00.000")
                End If
                If TODATE.Length > 0 Then
                    cmd.Parameters.AddWithValue("@TODATE", TODATE & " 23:59:59.000")
                End If
                ' Whether the parameter is sent depends on BATCHID, but the value sent is AUTOID.
                If BATCHID.Length > 0 Then
                    cmd.Parameters.AddWithValue("@BATCH_ID", AUTOID)
                End If
                If batdesc.Length > 0 Then
                    cmd.Parameters.AddWithValue("@BATCH_DESC", batdesc)
                End If
                If carrier.Length > 0 Then
                    cmd.Parameters.AddWithValue("@CARRIER", carrier)
                End If
                If batsrc.Length > 0 Then
                    cmd.Parameters.AddWithValue("@BATCH_SOURCE", batsrc)
                End If
                ' These two values are fixed whatever the STATUS and OPERATION elements hold, so
                ' the procedure is always asked for shipped rows.
                cmd.Parameters.AddWithValue("@STATUS", "Shipped")
                cmd.Parameters.AddWithValue("@OPERATION", "BACKGROUNDJOB")

                cmd.Connection = sqlconn
                Dim cmdAdapter As New SqlDataAdapter(cmd)
                ' Fill opens and closes the connection itself; the Using only disposes it.
                cmdAdapter.Fill(dss)
                dbtable = dss
            End Using
            ' Row 0 is read before the count check. With no rows, or a null SHIPDATE, this throws
            ' and the outer Catch prints the error, so no void is attempted.
            shipdater = CStr(dbtable.Tables(0).Rows(0).Item("SHIPDATE"))
            If dbtable.Tables(0).Rows.Count > 0 Then
                For k As Integer = 0 To dbtable.Tables(0).Rows.Count - 1
                    ' Each row has its own Try, so one failed void is silently skipped and the
                    ' remaining rows are still processed.
                    Try
                        Dim carrierid As String = String.Empty
                        Dim trackingNO As String = String.Empty
                        Dim serviceType As String = String.Empty
                        ' If a column is missing, the values stay empty. An empty carrier matches
                        ' neither branch below, so the row is skipped.
                        Try
                            carrierid = dbtable.Tables(0).Rows(k).Item("Carrier").ToString()
                            trackingNO = dbtable.Tables(0).Rows(k).Item("Tracking_No").ToString()
                            serviceType = dbtable.Tables(0).Rows(k).Item("Service").ToString()
                        Catch ex As Exception

                        End Try
                        Dim dsServiceLevel As New DataSet
                        Using sqlconn1 As New SqlConnection(connectionstring)
                            Try
                                ' Service levels are matched on PLANTID, not the supplier plant.
                                ' If this query fails, dsServiceLevel has no tables. Tables(0)
                                ' then throws in the branch below and the row is skipped.
                                strQuery = "select * from XCARRIER_SERVICELEVEL where PLANT_ID=@PLANT_ID  AND CARRIER=@CARRIER  AND SERVICE_LEVEL_NAME=@SERVICE_LEVEL_NAME"
                                da = New SqlDataAdapter(strQuery, sqlconn1)
                                da.SelectCommand.Parameters.AddWithValue("@PLANT_ID", PLANTID)
                                da.SelectCommand.Parameters.AddWithValue("@CARRIER", carrierid)
                                da.SelectCommand.Parameters.AddWithValue("@SERVICE_LEVEL_NAME", serviceType)
                                dsServiceLevel = New DataSet
                                da.Fill(dsServiceLevel)
                            Catch ex As Exception
                            End Try
                        End Using
                        ' Matching is by prefix and ignores case. For example, "FedEx Ground"
                        ' becomes "FEDEX GROUND" and takes the FedEx branch; carriers other than
                        ' FedEx or UPS are ignored.
                        Dim carrierName As String = carrierid.ToUpper()
                        If carrierName.StartsWith("FEDEX") Then
                            ' A new processor is created for each row. It receives the row itself,
                            ' the carrier's service code, the shared plant and account objects,
                            ' and the request identifiers before the void is sent.
                            Dim wmsobj As New WMS_FEDEX
                            wmsobj.d = dbtable.Tables(0).Rows(k)
                            ' Uses only the first matching service level. With no match, Rows(0)
                            ' throws and the row is skipped.
                            wmsobj.service = dsServiceLevel.Tables(0).Rows(0)("SERVICE_LEVEL_CODE").ToString()
                            wmsobj.plant = plantadd
                            wmsobj.account = accountobj
                            wmsobj.fbatchid = BATCHID
                            wmsobj.fPLANTID = PLANTID
                            wmsobj.connectionstring = connectionstring
                            wmsobj.shippingurl = shippingurl
                            wmsobj.TrackingNo = trackingNO
                            wmsobj.IsSupplier = ISSUPPIER
                            wmsobj.SUPPLIER_PLANTID = SUPPLIERPLANTID
                            wmsobj.voidShipment_SOAP()
                        ElseIf carrierName.StartsWith("UPS") Then
                            Dim ups As New UPS_Process
                            ups.d = dbtable.Tables(0).Rows(k)
                            ups.service = dsServiceLevel.Tables(0).Rows(0)("SERVICE_LEVEL_CODE").ToString()
                            ups.plant = plantadd
                            ups.account = accountobj
                            ups.connectionstring = connectionstring
                            ups.shippingurl = shippingurl
                            ups.ubatchid = BATCHID
                            ups.uPLANTID = PLANTID
                            ups.TrackingNo = trackingNO
                            ups.IsSupplier = ISSUPPIER
                            ups.SUPPLIER_PLANTID = SUPPLIERPLANTID
                            ups.voidShipment_SOAP()
                        End If
                    Catch ex As Exception

                    End Try

                Next
            End If
        Catch ex As Exception
            ' The error is written to the console and not rethrown, so the caller cannot tell that
            ' the batch failed.
            Console.WriteLine("Error in cancel of batch " & BATCHID & " - " & ex.Message.ToString())
        End Try

    End Sub

End Class

''' <summary>
''' Every field starts as an empty string, so an instance passed on without being filled carries
''' blank address values.
''' </summary>
Public Class PLANTADDRESS
    Public company As String = ""
    Public contact As String = ""
    Public streetAddress1 As String = ""
    Public streetAddress2 As String = ""
    Public city As String = ""
    Public state As String = ""
    Public zipcode As String = ""
    Public country As String = ""
    Public Phone As String = ""
    Public email As String = ""
End Class

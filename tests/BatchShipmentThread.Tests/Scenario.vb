Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' One batch of a test's own, seeded through SqlClient into the SQL Server stand-in under keys that
''' no other test uses: the plant, the supplier plant's UPS and FedEx accounts, the service levels,
''' the batch and its rows. It runs the batch the way Module1.Main hands a request on.
''' </summary>
Public Class Scenario
    Public Const ConnectionString As String = "Data Source=localhost;Initial Catalog=xCarrier;User ID=xcarrier;Password=xcarrier"
    Public ReadOnly Key As String = Guid.NewGuid().ToString("N").Substring(0, 10)
    Public ReadOnly Supplier As Boolean

    Public Sub New(ByVal supplier As Boolean)
        Me.Supplier = supplier
        If supplier Then
            Exec("insert into XCARRIER_SUPPLIER_LOCATION (PLANT_ID, SUPPLIER_PLANT_ID, ACTIVE_PLANT, COMPANY_NAME, CONTACT, ADDRESS_LINE1, CITY, STATE, COUNTRY, ZIPCODE, PHONE) values (@p0, @p1, 'TRUE', 'Supplier Co', 'Sam', '2 Mill Rd', 'Dallas', 'TX', 'US', '75201', '5550100')", Plant, SupplierPlant)
        Else
            Exec("insert into XCARRIER_LOCATION (PLANT_ID, COMPANY, CONTACT, ADDRESS_LINE1, CITY, STATE, COUNTRY, ZIPCODE, PHONE) values (@p0, 'Acme', 'Ann', '1 Main St', 'Austin', 'TX', 'US', '78701', '5550101')", Plant)
        End If
        Exec("insert into " & Prefix & "BATCH (BATCH_ID, CUSTOMER_ID) values (@p0, @p1)", BatchId, Company)
        For Each level As String() In {New String() {"UPS", "UPS Ground", "03"}, New String() {"FEDEX", "FedEx Ground", "FEDEX_GROUND"}}
            Exec("insert into XCARRIER_SUPPLIER_CARRIER (PLANT_ID, CARRIER, CARRIERID, ACCOUNT_NUMBER, USER_ID, PASSWORD, URL_ACCEPT, URLVOID) values (@p0, @p1, @p1, @p2, 'shipper', 'secret', 'https://carrier.example/ship', 'https://carrier.example/void')", SupplierPlant, level(0), "AC" & Key.Substring(0, 4))
            Exec("insert into XCARRIER_SERVICELEVEL (CARRIERID, CARRIER, SERVICE_LEVEL_NAME, SERVICE_LEVEL_CODE, COMPANY_ID, PLANT_ID) values (@p0, @p0, @p1, @p2, @p3, @p4)", level(0), level(1), level(2), Company, Plant)
        Next
    End Sub

    Public ReadOnly Property Plant As String
        Get
            Return "P" & Key
        End Get
    End Property

    Public ReadOnly Property SupplierPlant As String
        Get
            Return "S" & Key
        End Get
    End Property

    Public ReadOnly Property Company As String
        Get
            Return "C" & Key
        End Get
    End Property

    Public ReadOnly Property BatchId As String
        Get
            Return "B" & Key
        End Get
    End Property

    ''' <summary>
    ''' XCARRIER_ or XCARRIER_SUPPLIER_, the start of every table name of this kind of batch.
    ''' </summary>
    Public ReadOnly Property Prefix As String
        Get
            Return If(Supplier, "XCARRIER_SUPPLIER_", "XCARRIER_")
        End Get
    End Property

    ''' <summary>
    ''' Adds a row of two packages of 4.5 lb to the batch, and its ship request; returns its ID.
    ''' </summary>
    Public Function AddRow(ByVal carrier As String, ByVal service As String, Optional ByVal shipToZip As Object = "80202",
                           Optional ByVal status As String = "Open", Optional ByVal tracking As Object = Nothing) As Integer
        Dim requestNo As String = "R" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Exec("insert into " & Prefix & "BATCH_SHIPMENTS (batchno, STATUS, CARRIER, SERVICE, Tracking_No, PLANT_ID, CUSTOMER_ID, LOGIN_ID, SHIPDATE, " &
             "REQUESTNO, ScannedBatchID, REF1, MATERIALID, DESCRIPTION, QTY, WEIGHT, SHIPFROMCOMPANY, SHIPFROMCONTACT, SHIPFROMADDRESSLINE1, " &
             "SHIPFROMCITY, SHIPFROMSTATE, SHIPFROMCOUNTRY, SHIPFROMZIPCODE, SHIPFROMPHONE, SHIPTOCOMPANY, SHIPTOCONTACT, SHIPTOADDRESSLINE1, " &
             "SHIPTOCITY, SHIPTOSTATE, SHIPTOCOUNTRY, SHIPTOZIPCODE, SHIPTOPHONE" & If(Supplier, ", SUPPLIER_PLANT_ID", "") & ") values " &
             "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, '5', '2026-12-16', @p7, @p8, @p7, 'M100', 'Widget', 2, 4.5, 'Acme', 'Ann', '1 Main St', " &
             "'Austin', 'TX', 'US', '78701', '5550101', 'Bob Co', 'Bob', '9 Elm St', 'Denver', 'CO', 'US', @p9, '5550102'" & If(Supplier, ", @p10", "") & ")",
             Key, status, carrier, service, tracking, Plant, Company, requestNo, BatchId, shipToZip, SupplierPlant)
        Exec("insert into XCARRIER_SHIPREQUESTMASTER (SHIPREQ_ID, STATUS) values (@p0, 'Open')", requestNo)
        Return CInt(Query("select ID from " & Prefix & "BATCH_SHIPMENTS where REQUESTNO = @p0", requestNo).Rows(0)(0))
    End Function

    ''' <summary>
    ''' The request file for this batch, with the tags that Module1, Batch and BatchCancel read.
    ''' </summary>
    Public Function Request(ByVal operation As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml("<BATCHREQUEST><OPERATION>" & operation & "</OPERATION><BATCHID>" & BatchId & "</BATCHID><AUTOID>" & Key & "</AUTOID>" &
                    "<PLANTID>" & Plant & "</PLANTID><SUPPLIER_PLANTID>" & SupplierPlant & "</SUPPLIER_PLANTID><ISSUPPIER>" & Supplier.ToString().ToUpper() & "</ISSUPPIER>" &
                    "<SHIPPINGENGINE_URL>http://localhost/ECSAPI/Service.asmx</SHIPPINGENGINE_URL><SHIPDATE>2026-12-16</SHIPDATE><SHIPTIME>10:00:00</SHIPTIME>" &
                    "<BATCHDESC>Test batch</BATCHDESC><BATCHSRC>Tests</BATCHSRC><CARRIER></CARRIER><FROMDATE>2026-12-16</FROMDATE><TODATE>2026-12-16</TODATE>" &
                    "<STATUS>Open</STATUS></BATCHREQUEST>")
        Return doc
    End Function

    ''' <summary>
    ''' Runs a SHIP request as Main does, then waits (bounded) until every row given has an outcome.
    ''' </summary>
    Public Sub Ship(ByVal ParamArray ids As Integer())
        Module1.xCarrierConnectionString = ConnectionString
        Dim bc As New Batch
        bc.connectionstring = Module1.xCarrierConnectionString
        bc.xml = Request("SHIP")
        bc.statBatch()
        WaitForOutcome(ids)
    End Sub

    Public Sub WaitForOutcome(ByVal ParamArray ids As Integer())
        WaitFor(Function() ids.All(Function(id) Row(id)("STATUS").ToString() <> "Open" OrElse Row(id)("ERROR_DESC").ToString().Length > 0))
    End Sub

    Public Sub Cancel()
        Module1.xCarrierConnectionString = ConnectionString
        Dim bco As New BatchCancel
        bco.connectionstring = Module1.xCarrierConnectionString
        bco.xml = Request("CANCEL")
        bco.statBatchCancel()
    End Sub

    Public Function Row(ByVal id As Integer) As DataRow
        Return Query("select * from " & Prefix & "BATCH_SHIPMENTS where ID = @p0", id).Rows(0)
    End Function

    ''' <summary>
    ''' The row is Shipped with the carrier's tracking number and freight, and the shipment, its
    ''' packages (one per unit, each with its own tracking number), packing items, label document
    ''' with one URL per package, and the Shipped ship request are all stored. It first waits for the
    ''' last of these, the URLs, since the row is Shipped before the rest is stored.
    ''' </summary>
    Public Sub AssertShipped(ByVal id As Integer, ByVal carrier As String)
        WaitFor(Function() Query("select * from " & Prefix & "SHIPMENT_DOCUMENT_URLS where SHIPPING_NUM = @p0", Row(id)("ECS_SHIPPINGNO")).Rows.Count = 2)
        Dim r As DataRow = Row(id)
        Assert.Equal("Shipped", r("STATUS"))
        Assert.Equal(carrier, r("CARRIER"))
        Assert.Equal("", r("ERROR_DESC"))
        Assert.True(CDbl(r("Freight")) > 0)
        Dim shipment As DataRow = Query("select * from " & Prefix & "SHIPMENTS where SHIPPING_NUM = @p0", r("ECS_SHIPPINGNO")).Rows(0)
        Assert.Equal(r("Tracking_No"), shipment("TRACKING_NUMBER"))
        Assert.Equal(carrier, shipment("CARRIER_DESCRIPTION"))
        Assert.Equal(r("REF1"), shipment("REFERENCE1"))
        Dim packages As DataTable = Query("select * from " & Prefix & "PACKAGE_MASTER where SHIPPING_NUM = @p0", r("ECS_SHIPPINGNO"))
        Assert.Equal(2, packages.Rows.Count)
        Assert.Equal(r("Tracking_No"), packages.Rows(0)("TRACKING_NUM"))
        Assert.NotEqual(packages.Rows(0)("TRACKING_NUM"), packages.Rows(1)("TRACKING_NUM"))
        Assert.Equal(2, Query("select * from " & Prefix & "PACKING_ITEMS where HANDLING_UNIT in (@p0, @p1)", packages.Rows(0)("HANDLING_UNIT"), packages.Rows(1)("HANDLING_UNIT")).Rows.Count)
        Assert.Equal(1, Query("select * from " & Prefix & "SHIPMENT_DOCUMENTS where SHIPPING_NUM = @p0", r("ECS_SHIPPINGNO")).Rows.Count)
        Assert.Equal(2, Query("select * from " & Prefix & "SHIPMENT_DOCUMENT_URLS where SHIPPING_NUM = @p0", r("ECS_SHIPPINGNO")).Rows.Count)
        Dim request As DataRow = Query("select * from XCARRIER_SHIPREQUESTMASTER where SHIPREQ_ID = @p0", r("REQUESTNO")).Rows(0)
        Assert.Equal("Shipped", request("STATUS"))
        Assert.Equal(r("Tracking_No"), request("TRACKING_NUM"))
    End Sub

    ''' <summary>
    ''' Polls every quarter second until the condition holds, and fails after a minute.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddMinutes(1)
        While Not condition()
            Assert.True(DateTime.Now < deadline, "timed out waiting")
            Threading.Thread.Sleep(250)
        End While
    End Sub

    Public Shared Sub Exec(ByVal sql As String, ByVal ParamArray values As Object())
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Command(sql, cn, values).ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Query(ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Dim table As New DataTable()
        Using cn As New SqlConnection(ConnectionString)
            Dim adapter As New SqlDataAdapter(Command(sql, cn, values))
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Private Shared Function Command(ByVal sql As String, ByVal cn As SqlConnection, ByVal values As Object()) As SqlCommand
        Dim cmd As New SqlCommand(sql, cn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function
End Class

''' <summary>
''' SHIP requests run as Main hands them to Batch: the jobs for UPS and FedEx rows, and the error
''' paths a row can end in.
''' </summary>
Public Class ShipTests
    <Fact>
    Public Sub ShipsTheUpsRowsOfASupplierBatch()
        Dim batch As New Scenario(True)
        Dim id As Integer = batch.AddRow("UPS", "UPS Ground")
        batch.Ship(id)
        batch.AssertShipped(id, "UPS")
        ' The stored tracking number must have the UPS form, starting with 1Z.
        Assert.StartsWith("1Z", batch.Row(id)("Tracking_No").ToString())
    End Sub

    <Fact>
    Public Sub ShipsTheFedExRowsOfABatch()
        Dim batch As New Scenario(False)
        Dim id As Integer = batch.AddRow("FEDEX", "FedEx Ground")
        batch.Ship(id)
        batch.AssertShipped(id, "FEDEX")
        Assert.Equal("FedEx Ground", batch.Row(id)("SERVICE"))
    End Sub

    <Fact>
    Public Sub ShipsWithMarkupCharactersInTheUpsCredentialsAndPlantCompany()
        Dim batch As New Scenario(False)
        ' Credentials and a company name holding &, < and > must not break the request the program
        ' builds.
        Scenario.Exec("update XCARRIER_SUPPLIER_CARRIER set USER_ID = 'ship&co', PASSWORD = 'p<w>&1' where PLANT_ID = @p0", batch.SupplierPlant)
        Scenario.Exec("update XCARRIER_LOCATION set COMPANY = 'Acme & Sons' where PLANT_ID = @p0", batch.Plant)
        Dim id As Integer = batch.AddRow("UPS", "UPS Ground")
        batch.Ship(id)
        batch.AssertShipped(id, "UPS")
        ' The copy of the carrier response is named after the row's REF1; on Linux this path is
        ' relative to the test's working directory.
        Dim copy As String = IO.File.ReadAllText("c:\Shipping\xml\response_" & batch.Row(id)("REF1").ToString() & "_.xml")
        Assert.Contains("<v1:Password>****</v1:Password>", copy)
        ' The password must be masked in the copy, not merely escaped.
        Assert.DoesNotContain("p&lt;w&gt;&amp;1", copy)
    End Sub

    <Theory>
    <InlineData("UPS", "UPS Ground")>
    <InlineData("FEDEX", "FedEx Ground")>
    Public Sub AnEngineErrorLandsInErrorDescAndTheRowStaysOpen(ByVal carrier As String, ByVal service As String)
        Dim batch As New Scenario(False)
        ' A Nothing zip becomes DBNull through Scenario's Command, so the row has no ship-to
        ' postal code and the engine rejects it.
        Dim id As Integer = batch.AddRow(carrier, service, shipToZip:=Nothing)
        batch.Ship(id)
        Assert.Equal("Missing or invalid ship to postal code", batch.Row(id)("ERROR_DESC"))
        Assert.Equal("Open", batch.Row(id)("STATUS"))
        ' No shipment may be stored under the row's request number.
        Assert.Equal(0, Scenario.Query("select * from XCARRIER_SHIPMENTS where DELIVERY_NUM = @p0", batch.Row(id)("REQUESTNO")).Rows.Count)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ARowWithoutServiceLevelGetsTheErrorOnItsOwnRow(ByVal supplier As Boolean)
        Dim batch As New Scenario(supplier)
        ' Only UPS Ground and FedEx Ground are seeded as service levels, so this service has no
        ' code to look up.
        Dim id As Integer = batch.AddRow("UPS", "UPS Teleport")
        batch.Ship(id)
        Assert.Equal("Unable to get service level code", batch.Row(id)("ERROR_DESC"))
        Assert.Equal("Open", batch.Row(id)("STATUS"))
    End Sub
End Class

''' <summary>
''' CANCEL requests run as Main hands them to BatchCancel.
''' </summary>
Public Class CancelTests
    <Fact>
    Public Sub CancelsTheShippedUpsAndFedExRowsOfABatch()
        Dim batch As New Scenario(False)
        Dim ups As Integer = batch.AddRow("UPS", "UPS Ground")
        Dim fedex As Integer = batch.AddRow("FEDEX", "FedEx Ground")
        ' Ship polls until both rows have left Open or carry an error, so their status can be read
        ' straight after.
        batch.Ship(ups, fedex)
        Assert.Equal("Shipped", batch.Row(fedex)("STATUS"))
        batch.Cancel()
        For Each id As Integer In {ups, fedex}
            Assert.Equal("Cancelled", batch.Row(id)("STATUS"))
            Assert.Equal("", batch.Row(id)("ERROR_DESC"))
        Next
    End Sub

    <Fact>
    Public Sub AVoidOfANumberNeverIssuedRecordsTheErrorOnTheRow()
        Dim batch As New Scenario(True)
        Dim id As Integer = batch.AddRow("UPS", "UPS Ground", status:="Shipped", tracking:="1Z0000000000000000")
        ' The row is seeded as Shipped with a number that no SHIP produced, so the void fails: the
        ' row keeps its status and the error goes into ERROR_DESC.
        batch.Cancel()
        Assert.Equal("No shipment found for tracking number 1Z0000000000000000", batch.Row(id)("ERROR_DESC"))
        Assert.Equal("Shipped", batch.Row(id)("STATUS"))
    End Sub
End Class

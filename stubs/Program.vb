' Starts the stand-ins the program needs on this machine: the SQL Server stand-in on
' localhost:1433 and the shipping engine stand-in at http://localhost/ECSAPI/Service.asmx.
' The one argument, if given, is a SQLite database file to keep the data in; without it the
' database is fresh in memory for each start.
Imports System.Threading

Module Program
    Sub Main(ByVal args() As String)
        Dim database As New Database(If(args.Length > 0, args(0), ":memory:"))
        Dim sqlServer As New SqlServerStandIn(database)
        sqlServer.Start(1433)
        Dim engine As New ShippingEngine()
        engine.Start("http://localhost:80/ECSAPI/")
        Console.WriteLine("SQL Server stand-in on localhost:1433, shipping engine stand-in at http://localhost/ECSAPI/Service.asmx")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs work on a thread of its own that does not keep the program alive.
    ''' </summary>
    Public Sub RunInBackground(ByVal work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub
End Module

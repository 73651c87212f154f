Imports System.IO
Imports System.Text

''' <summary>
''' The program itself, started with mono in a run folder of its own under the tests' virtual
''' display, as its users run it. One at a time, so that only its icon is in the tray.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' On Linux backslashes are not separators, so Path.Combine(run, Inbox) names one folder
    ''' directly in the run folder whose whole name is this string, and Backup &amp; "ship.xml"
    ''' names a single file there rather than a file inside a BACKUP folder.
    ''' </summary>
    Private Const Inbox As String = "c:\Shipping\ECS\SupplierBatchShipRequest\INBOX"
    Private Const Backup As String = "c:\Shipping\ECS\SupplierBatchShipRequest\BACKUP\"
    ''' <summary>
    ''' Filled on the program's output thread and read on the test thread, hence the SyncLock in
    ''' both Launch and Text.
    ''' </summary>
    Private ReadOnly output As New StringBuilder()

    <Fact>
    Public Sub StartPrintsEachFileAndGoesOnPastARequestWithoutOperation()
        Dim run As String = NewRunFolder()
        File.WriteAllText(Path.Combine(run, Inbox, "nooperation.xml"), "<BATCHREQUEST><BATCHID>B1</BATCHID></BATCHREQUEST>")
        File.WriteAllText(Path.Combine(run, Inbox, "unknown.xml"), "<BATCHREQUEST><OPERATION>SHIP</OPERATION><BATCHID>B0</BATCHID></BATCHREQUEST>")
        Using program As Process = Launch(run)
            ' Waits for at least two read errors and for unknown.xml to reach Backup, so both
            ' files have been handled before the printed lines are checked.
            Scenario.WaitFor(Function() Count("Error in reading xml") >= 2 AndAlso File.Exists(Path.Combine(run, Backup & "unknown.xml")))
            Assert.Contains("File Name: nooperation.xml", Text())
            Assert.Contains("File Extension: .xml", Text())
            Assert.Contains("Error in batch B0 - ", Text())
            Assert.False(program.HasExited)
            program.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownOperationLeavesTheFileInInbox()
        Dim run As String = NewRunFolder()
        File.WriteAllText(Path.Combine(run, Inbox, "hold.xml"), "<BATCHREQUEST><OPERATION>HOLD</OPERATION><BATCHID>B1</BATCHID></BATCHREQUEST>")
        Using program As Process = Launch(run)
            ' The file name printed twice means the inbox was scanned again with hold.xml still in
            ' it.
            Scenario.WaitFor(Function() Count("File Name: hold.xml") >= 2)
            program.Kill()
        End Using
        Assert.True(File.Exists(Path.Combine(run, Inbox, "hold.xml")))
        Assert.DoesNotContain("Error in reading xml", Text())
    End Sub

    <Fact>
    Public Sub ShipsTheUpsRowsOfACompanyBatchAndMovesTheRequestToBackup()
        Dim batch As New Scenario(False)
        Dim id As Integer = batch.AddRow("UPS", "UPS Ground")
        Dim run As String = NewRunFolder()
        ' A stale backup of the same name is placed first, so the check after the run shows that
        ' the request overwrote it.
        File.WriteAllText(Path.Combine(run, Backup & "ship.xml"), "<BATCHREQUEST/>")
        File.WriteAllText(Path.Combine(run, Inbox, "nooperation.xml"), "<BATCHREQUEST/>")
        batch.Request("SHIP").Save(Path.Combine(run, Inbox, "ship.xml"))
        Using program As Process = Launch(run)
            ' The request leaving the inbox shows that the program took it; the row's outcome is
            ' then awaited through the database.
            Scenario.WaitFor(Function() Not File.Exists(Path.Combine(run, Inbox, "ship.xml")))
            batch.WaitForOutcome(id)
            batch.AssertShipped(id, "UPS")
            program.Kill()
        End Using
        Assert.Contains("<BATCHID>" & batch.BatchId & "</BATCHID>", File.ReadAllText(Path.Combine(run, Backup & "ship.xml")))
    End Sub

    <Fact>
    Public Sub ExitInTheTrayMenuEndsTheProgram()
        ' trayer provides a system tray on the virtual display for the program's icon to dock in.
        Using tray As Process = Process.Start("trayer", "--edge top --align left --widthtype request --heighttype pixel --height 24")
            Try
                Using program As Process = Launch(NewRunFolder())
                    Dim panel As Dictionary(Of String, Integer) = Nothing
                    ' The tray's window is named panel; a width over 10 pixels is taken as the
                    ' icon having docked.
                    Scenario.WaitFor(Function()
                                         panel = Geometry("panel")
                                         Return panel IsNot Nothing AndAlso panel("WIDTH") > 10
                                     End Function)
                    Dim menu As Dictionary(Of String, Integer) = Nothing
                    ' Right-clicks the tray's centre on each poll until a window named Menu PopUp
                    ' exists, so a click sent before the icon is ready gets retried.
                    Scenario.WaitFor(Function()
                                         Click(panel, 3)
                                         menu = Geometry("Menu PopUp")
                                         Return menu IsNot Nothing
                                     End Function)
                    ' A left click at the menu's centre, which the test expects to be Exit.
                    Click(menu, 1)
                    Assert.True(program.WaitForExit(15000))
                    Assert.Equal(0, program.ExitCode)
                End Using
            Finally
                ' Kills the tray even when an assertion above fails, so it does not outlive the
                ' test.
                tray.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A fresh run folder holding the INBOX folder under its literal Windows name, and the path
    ''' that XmlDocument.Load makes of it (backslashes turned to slashes) linked to that folder.
    ''' </summary>
    Private Shared Function NewRunFolder() As String
        Dim run As String = Path.Combine(Path.GetTempPath(), "run-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(run, Inbox))
        Directory.CreateDirectory(Path.Combine(run, "c:/Shipping/ECS/SupplierBatchShipRequest"))
        ' The link lies four folders below the run folder (c:, Shipping, ECS,
        ' SupplierBatchShipRequest), so ../../../../ climbs back to the run folder and points at
        ' the literally named INBOX folder.
        Tool("ln", "-s ""../../../../" & Inbox & """ ""c:/Shipping/ECS/SupplierBatchShipRequest/INBOX""", run)
        Return run
    End Function

    Private Function Launch(ByVal run As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BatchShipmentThread.exe") & """")
        ' Relative names such as c:\Shipping\... then resolve inside the run folder, since on
        ' Linux they are not rooted.
        info.WorkingDirectory = run
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim program As Process = Process.Start(info)
        ' Lines arrive on another thread; at end of stream e.Data is Nothing and AppendLine adds
        ' just an empty line.
        AddHandler program.OutputDataReceived, Sub(sender, e)
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        program.BeginOutputReadLine()
        Return program
    End Function

    Private Function Text() As String
        SyncLock output
            Return output.ToString()
        End SyncLock
    End Function

    Private Function Count(ByVal line As String) As Integer
        ' Counts non-overlapping occurrences: splitting "x A y A" on "A" gives three pieces, so 2.
        Return Text().Split({line}, StringSplitOptions.None).Length - 1
    End Function

    ''' <summary>
    ''' The position and size of the first window with that name, or Nothing while there is none.
    ''' </summary>
    Private Shared Function Geometry(ByVal name As String) As Dictionary(Of String, Integer)
        ' getwindowgeometry --shell prints KEY=value lines such as X, Y, WIDTH and HEIGHT for the
        ' first match (%1); no output means there is no such window yet.
        Dim lines As String() = Tool("xdotool", "search --name """ & name & """ getwindowgeometry --shell %1").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length = 0 Then Return Nothing
        Return lines.Select(Function(l) l.Split("="c)).ToDictionary(Function(p) p(0), Function(p) CInt(p(1)))
    End Function

    Private Shared Sub Click(ByVal window As Dictionary(Of String, Integer), ByVal button As Integer)
        ' Aims at the window's centre: X=100 and WIDTH=24 give 100 + 24 \ 2 = 112.
        Tool("xdotool", "mousemove " & (window("X") + window("WIDTH") \ 2) & " " & (window("Y") + window("HEIGHT") \ 2) & " click " & button)
    End Sub

    Private Shared Function Tool(ByVal name As String, ByVal arguments As String, Optional ByVal folder As String = ".") As String
        Dim info As New ProcessStartInfo(name, arguments)
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' Output is read to the end before WaitForExit, so a tool that fills the pipe cannot
            ' leave both processes waiting.
            Dim result As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return result
        End Using
    End Function
End Class

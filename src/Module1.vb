' Runs as a console process with a tray icon and polls an inbox folder forever, loading each XML
' request and dispatching it by its OPERATION element. SHIP requests go to Batch.statBatch and
' CANCEL requests go to BatchCancel.statBatchCancel. Each handler gets the connection string read
' at startup and the loaded document. After a handler returns, the file moves to the backup
' folder. Files with any other operation stay in the inbox and are read again on every pass.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms

Module Module1
    Public updateshippingcon As SqlConnection
    Public responsecount As Integer = 0
    Public count As Integer = 0
    Public xCarrierConnectionString As String = String.Empty
    Dim objSaveShipment As New SaveShipment
    Dim notify As NotifyIcon
    Dim contextmenu As New ContextMenu

    Sub Main(ByVal args() As String)
        Try
            ' If this entry cannot be read, the error is printed and the string stays empty, yet
            ' polling still starts and handlers receive that empty value.
            xCarrierConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("xCarrierConnectionString").ConnectionString

        Catch ex As Exception
            Console.WriteLine("Error in reading connection string" + ex.Message.ToString())
        End Try
        notify = New NotifyIcon()
        notify.Icon = SystemIcons.Application
        contextmenu.MenuItems.Add("Exit", AddressOf Menu_OnExit)
        notify.ContextMenu = contextmenu
        notify.Visible = True

        ' Passes run back to back with no wait, so the folder is rescanned continuously. DoEvents
        ' lets the tray menu's click run inside this loop, which is how Exit gets reached.
        While (True)
            Application.DoEvents()
            ' A new document is created each pass, and Load replaces its content for each file in
            ' that pass.
            Dim doc As New XmlDocument
            Dim files() As FileInfo
            Dim filesize As String
            filesize = ""
            Dim dir As New DirectoryInfo("c:\Shipping\ECS\SupplierBatchShipRequest\INBOX")
            Dim backup As New DirectoryInfo("c:\Shipping\ECS\SupplierBatchShipRequest\BACKUP")

            Try
                files = dir.GetFiles("*.xml")

                For Each xmlFile As FileInfo In files
                    Try
                        ' Length is in bytes. For example, 2560 bytes gives 2.5, and Math.Round
                        ' uses banker's rounding to give 2.
                        filesize = Math.Round((xmlFile.Length / 1024)).ToString()
                        Console.WriteLine("File Name: {0}", xmlFile.Name)
                        Console.WriteLine("File Full Name: {0}", xmlFile.FullName)
                        Console.WriteLine("File Size (KB): {0}", filesize)
                        Console.WriteLine("File Extension: {0}", xmlFile.Extension)
                        Console.WriteLine("Last Accessed: {0}", xmlFile.LastAccessTime)
                        Console.WriteLine("Read Only: {0}", xmlFile.IsReadOnly.ToString())
                        doc.Load(xmlFile.FullName)
                        ' Only the first OPERATION and BATCHID elements are read. If either is
                        ' missing, this throws, and the pass goes on with the next file.
                        Dim Operation As String = doc.GetElementsByTagName("OPERATION").Item(0).InnerText
                        Dim batchid As String = doc.GetElementsByTagName("BATCHID").Item(0).InnerText
                        ' ToUpper makes the match case-insensitive, so "ship" and "Ship" both
                        ' qualify. An unmatched operation does nothing, and its file is not moved.
                        If (Operation.ToUpper() = "SHIP") Then
                            Dim bc As New Batch
                            bc.connectionstring = xCarrierConnectionString
                            bc.xml = doc
                            Console.WriteLine("Entered in Ship method for " + batchid)
                            bc.statBatch()
                            ' The file moves only after the handler returns, so a request whose
                            ' handler throws stays in INBOX for the next pass. It replaces a backup of
                            ' the same name.
                            File.Delete(backup.ToString() + "\" + xmlFile.Name)
                            File.Move(xmlFile.FullName, backup.ToString() + "\" + xmlFile.Name)
                        ElseIf (Operation.ToUpper() = "CANCEL") Then
                            Dim bco As New BatchCancel
                            bco.connectionstring = xCarrierConnectionString
                            bco.xml = doc
                            Console.WriteLine("Entered in Cancel method")
                            bco.statBatchCancel()
                            File.Delete(backup.ToString() + "\" + xmlFile.Name)
                            File.Move(xmlFile.FullName, backup.ToString() + "\" + xmlFile.Name)
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error in reading xml" + ex.Message.ToString())
                    End Try
                Next
            Catch ex As Exception
                ' Reaching here means the folder listing failed, for instance if INBOX does not
                ' exist, so the whole pass is skipped and retried.
                Console.WriteLine("Error in reading xml" + ex.Message.ToString())
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Hiding and disposing the icon first removes it from the tray, and then End stops the process
    ''' and its polling loop immediately.
    ''' </summary>
    Private Sub Menu_OnExit(ByVal sender As Object, ByVal e As EventArgs)
        notify.Visible = False
        notify.Dispose()
        End
    End Sub

End Module

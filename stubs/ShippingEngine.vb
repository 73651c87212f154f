' Stand-in for the shipping engine web service (SOAP processRequest at
' http://localhost/ECSAPI/Service.asmx), which passes each request on to the carrier and cannot
' be had here. It reads the carrier request inside strContents1 (UPS ShipmentRequest and
' VoidShipmentRequest, FedEx ProcessShipmentRequest and DeleteShipmentRequest), refuses what a
' carrier would refuse with an Error element, and otherwise computes its reply from the request:
' tracking numbers, freight from the weights and the service, label documents. It remembers what
' it issued and voided while it runs.
Imports System.Globalization
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Xml

''' <summary>
''' Each HTTP request is answered on its own background thread: Answer takes the first strContents1
''' element, Process picks Ship or Void by which carrier request element it holds, and a request
''' that cannot be read or is not recognised comes back as an Error reply, just like a refused one.
''' The serial counter and the issued and voided sets are shared by all threads and change only
''' under a lock on issued. Every package number maps to the first number of its shipment, so
''' voiding any one package voids the whole shipment, and a later void of another package in it is
''' refused. Nothing is kept on disk, so numbers issued before a restart cannot be voided after it.
''' </summary>
Public Class ShippingEngine
    Private ReadOnly listener As New HttpListener()
    ' carrier:number of every tracking number issued -> carrier:master number of its shipment
    Private ReadOnly issued As New Dictionary(Of String, String)
    Private ReadOnly voided As New HashSet(Of String)
    Private serial As Long = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerSecond Mod 10000000

    Public Sub Start(ByVal prefix As String)
        listener.Prefixes.Add(prefix)
        listener.Start()
        RunInBackground(AddressOf AcceptLoop)
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            RunInBackground(Sub() Answer(context))
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim reply As String
        Try
            Dim doc As New XmlDocument()
            doc.Load(context.Request.InputStream)
            reply = Process(doc.GetElementsByTagName("strContents1")(0))
        Catch ex As Exception
            reply = Failure("Request could not be read: " & ex.Message)
        End Try
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Process(ByVal contents As XmlNode) As String
        If Find(contents, "ShipmentRequest") IsNot Nothing Then
            Return Ship("UPS", contents, Text(contents, "Username"), Text(contents, "Password"), Text(contents, "ShipperNumber"),
                        Find(contents, "ShipTo"), Text(Find(contents, "Service"), "Code"), "Package", "PackageWeight", "Weight")
        ElseIf Find(contents, "ProcessShipmentRequest") IsNot Nothing Then
            Return Ship("FEDEX", contents, Text(contents, "Key"), Text(Find(contents, "UserCredential"), "Password"),
                        Text(Find(contents, "ClientDetail"), "AccountNumber"), Find(contents, "Recipient"),
                        Text(contents, "ServiceType"), "RequestedPackageLineItems", "Weight", "Value")
        ElseIf Find(contents, "VoidShipmentRequest") IsNot Nothing Then
            Return Void("UPS", Text(contents, "Username"), Text(contents, "Password"), Text(contents, "ShipmentIdentificationNumber"))
        ElseIf Find(contents, "DeleteShipmentRequest") IsNot Nothing Then
            Return Void("FEDEX", Text(contents, "Key"), Text(Find(contents, "UserCredential"), "Password"), Text(Find(contents, "TrackingId"), "TrackingNumber"))
        End If
        Return Failure("Unknown carrier request")
    End Function

    ''' <summary>
    ''' Checks a ship request as the carrier would, then issues one tracking number per package
    ''' and prices the shipment.
    ''' </summary>
    Private Function Ship(ByVal carrier As String, ByVal contents As XmlNode, ByVal user As String, ByVal password As String,
                          ByVal account As String, ByVal shipTo As XmlNode, ByVal service As String,
                          ByVal packageName As String, ByVal weightParent As String, ByVal weightName As String) As String
        If user.Length = 0 OrElse password.Length = 0 Then Return Failure("Invalid authentication information: user name and password are required")
        If account.Length = 0 Then Return Failure("Missing or invalid shipper account number")
        If Text(shipTo, "PostalCode").Length = 0 Then Return Failure("Missing or invalid ship to postal code")
        If Text(shipTo, "CountryCode").Length = 0 Then Return Failure("Missing or invalid ship to country code")
        If service.Length = 0 Then Return Failure("Missing or invalid service code")
        Dim packages As XmlNodeList = contents.SelectNodes(".//*[local-name()='" & packageName & "']")
        If packages.Count = 0 Then Return Failure("The shipment has no package")
        Dim freight As Decimal = 0
        For Each package As XmlNode In packages
            Dim weightText As String = Text(Find(package, weightParent), weightName)
            Dim weight As Decimal
            If Not Decimal.TryParse(weightText, NumberStyles.Number, CultureInfo.InvariantCulture, weight) OrElse weight <= 0 Then
                Return Failure("Missing or invalid package weight: " & weightText)
            End If
            freight += (8.5D + 0.95D * weight) * ServiceFactor(service)
        Next

        Dim numbers As New List(Of String)
        SyncLock issued
            For i As Integer = 1 To packages.Count
                serial += 1
                If carrier = "UPS" Then
                    numbers.Add("1Z" & (account.ToUpperInvariant() & "000000").Substring(0, 6) & service.PadLeft(2, "0"c).Substring(0, 2) & serial.ToString("D8"))
                Else
                    numbers.Add((794000000000L + serial).ToString())
                End If
                issued(carrier & ":" & numbers.Last()) = carrier & ":" & numbers(0)
            Next
        End SyncLock

        Dim reply As New StringBuilder("<processRequestResult>")
        reply.Append("<MasterTracking>" & numbers(0) & "</MasterTracking>")
        For Each number As String In numbers
            reply.Append("<TrackingNumber>" & number & "</TrackingNumber>")
        Next
        reply.Append("<TotalFreight>" & Math.Round(freight, 2).ToString("0.00", CultureInfo.InvariantCulture) & "USD</TotalFreight>")
        reply.Append("<DOCUMENTS><DOCUMENT><PROVIDER>" & carrier & "</PROVIDER><DOCUMENTTYPE>LABEL</DOCUMENTTYPE>")
        reply.Append("<DOCUMENTDESCRIPTION>" & carrier & " shipping label</DOCUMENTDESCRIPTION>")
        reply.Append("<NUMBEROFFOCUMENTS>" & numbers.Count & "</NUMBEROFFOCUMENTS>")
        For Each number As String In numbers
            reply.Append("<DOCUMENTURL>http://localhost/ECSAPI/Labels/" & number & If(carrier = "UPS", ".gif", ".png") & "</DOCUMENTURL>")
        Next
        reply.Append("</DOCUMENT></DOCUMENTS></processRequestResult>")
        Return reply.ToString()
    End Function

    ''' <summary>
    ''' Voids the shipment of a tracking number this engine issued for the carrier, once.
    ''' </summary>
    Private Function Void(ByVal carrier As String, ByVal user As String, ByVal password As String, ByVal number As String) As String
        If user.Length = 0 OrElse password.Length = 0 Then Return Failure("Invalid authentication information: user name and password are required")
        SyncLock issued
            If Not issued.ContainsKey(carrier & ":" & number) Then Return Failure("No shipment found for tracking number " & number)
            Dim master As String = issued(carrier & ":" & number)
            If Not voided.Add(master) Then Return Failure("The shipment of tracking number " & number & " has already been voided")
        End SyncLock
        Return "<processRequestResult><VoidStatus>Voided</VoidStatus><TrackingNumber>" & SecurityElement.Escape(number) & "</TrackingNumber></processRequestResult>"
    End Function

    ''' <summary>
    ''' How much dearer than ground a service is; an unknown code is priced between.
    ''' </summary>
    Private Shared Function ServiceFactor(ByVal service As String) As Decimal
        Select Case service.ToUpperInvariant()
            Case "03", "FEDEX_GROUND", "GROUND_HOME_DELIVERY" : Return 1D
            Case "12", "FEDEX_EXPRESS_SAVER" : Return 1.5D
            Case "02", "FEDEX_2_DAY" : Return 2D
            Case "13", "STANDARD_OVERNIGHT" : Return 2.6D
            Case "01", "14", "PRIORITY_OVERNIGHT", "FIRST_OVERNIGHT" : Return 3D
            Case Else : Return 1.5D
        End Select
    End Function

    Private Shared Function Failure(ByVal message As String) As String
        Return "<processRequestResult><Error>" & SecurityElement.Escape(message) & "</Error></processRequestResult>"
    End Function

    Private Shared Function Find(ByVal node As XmlNode, ByVal name As String) As XmlNode
        If node Is Nothing Then Return Nothing
        Return node.SelectSingleNode(".//*[local-name()='" & name & "']")
    End Function

    ''' <summary>
    ''' The trimmed text of the first element called name under node, or "" when there is none.
    ''' </summary>
    Private Shared Function Text(ByVal node As XmlNode, ByVal name As String) As String
        Dim found As XmlNode = Find(node, name)
        Return If(found Is Nothing, "", found.InnerText.Trim())
    End Function
End Class

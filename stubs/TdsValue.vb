' Part of the SQL Server stand-in: reads the parameter values that SqlClient sends and writes the
' column and output values of a reply, in TDS's own encodings.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Decodes the TDS parameter values SqlClient sends and writes reply columns and output values as
''' int, bigint, float or nvarchar(max), picking the type from the values themselves.
''' </summary>
Public Enum TdsKind
    Int4
    Int8
    Float
    NVarChar
End Enum

Public Module TdsValue
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, 0}
    Private ReadOnly BaseDate As New DateTime(1900, 1, 1)

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value; type is its type byte. Nulls come back as
    ''' DBNull.Value.
    ''' </summary>
    Public Function Read(ByVal r As BinaryReader, ByRef type As Byte) As Object
        type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Select Case type
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H6D : Return If(size = 4, CDbl(r.ReadSingle()), r.ReadDouble())
                    Case &H6F : Return BaseDate.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
                    Case Else
                        Select Case size
                            Case 1 : Return CInt(r.ReadByte())
                            Case 2 : Return CInt(r.ReadInt16())
                            Case 4 : Return r.ReadInt32()
                            Case Else : Return r.ReadInt64()
                        End Select
                End Select
            Case &H6A, &H6C
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude(15) As Byte
                r.Read(magnitude, 0, size - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxSize As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte() = If(maxSize = &HFFFF, ReadPlp(r), ReadShortBytes(r))
                If bytes Is Nothing Then Return DBNull.Value
                ' Varchar and char values (0xA7, 0xAF) are decoded as UTF-8 in this stub, ignoring
                ' the collation bytes skipped above, whereas SQL Server decodes them by the code
                ' page of their collation.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(bytes), Encoding.UTF8.GetString(bytes))
            Case &H63
                r.ReadInt32()
                r.ReadBytes(5)
                Dim size As Integer = r.ReadInt32()
                If size = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(size))
            Case Else
                ' Any other type byte throws in this stub, whereas SQL Server also takes
                ' parameters such as varbinary, uniqueidentifier and datetime2.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported")
        End Select
    End Function

    Private Function ReadShortBytes(ByVal r As BinaryReader) As Byte()
        Dim size As Integer = r.ReadUInt16()
        Return If(size = &HFFFF, Nothing, r.ReadBytes(size))
    End Function

    Private Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    ''' <summary>
    ''' The type a column goes out as: text if any value is text, else float if any is, else int
    ''' (bigint when a value needs it); a column of nulls takes its declared SQLite type.
    ''' </summary>
    Public Function KindOf(ByVal result As ResultSet, ByVal column As Integer) As TdsKind
        Dim kind As TdsKind = TdsKind.Int4
        Dim seen As Boolean = False
        For Each row As Object() In result.Rows
            Dim value As Object = row(column)
            If TypeOf value Is DBNull Then Continue For
            seen = True
            If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                If kind <> TdsKind.NVarChar Then kind = TdsKind.Float
            ElseIf TypeOf value Is Long OrElse TypeOf value Is Integer Then
                If kind = TdsKind.Int4 AndAlso (CLng(value) > Integer.MaxValue OrElse CLng(value) < Integer.MinValue) Then kind = TdsKind.Int8
            Else
                kind = TdsKind.NVarChar
            End If
        Next
        If seen Then Return kind
        Dim declared As String = result.DeclaredTypes(column).ToUpperInvariant()
        If declared.Contains("INT") Then Return TdsKind.Int4
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then Return TdsKind.Float
        Return TdsKind.NVarChar
    End Function

    ''' <summary>
    ''' The type an output parameter goes back as: the int or text type it was sent with.
    ''' </summary>
    Public Function KindOf(ByVal declaredType As Byte, ByVal value As Object) As TdsKind
        Select Case declaredType
            Case &H26 : Return If(TypeOf value Is Long AndAlso CLng(value) > Integer.MaxValue, TdsKind.Int8, TdsKind.Int4)
            Case &H6D, &H6A, &H6C : Return TdsKind.Float
            ' Output parameters sent as bit or datetime come back as nvarchar in this stub,
            ' whereas SQL Server returns each output parameter in its declared type.
            Case Else : Return TdsKind.NVarChar
        End Select
    End Function

    Public Sub WriteType(ByVal w As BinaryWriter, ByVal kind As TdsKind)
        Select Case kind
            Case TdsKind.Int4 : w.Write(New Byte() {&H26, 4})
            Case TdsKind.Int8 : w.Write(New Byte() {&H26, 8})
            Case TdsKind.Float : w.Write(New Byte() {&H6D, 8})
            Case Else
                w.Write(CByte(&HE7))
                w.Write(UShort.MaxValue)
                w.Write(Collation)
        End Select
    End Sub

    Public Sub WriteValue(ByVal w As BinaryWriter, ByVal kind As TdsKind, ByVal value As Object)
        If kind = TdsKind.NVarChar Then
            If TypeOf value Is DBNull OrElse value Is Nothing Then
                w.Write(UInt64.MaxValue)
                Return
            End If
            Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
            w.Write(CULng(bytes.Length))
            If bytes.Length > 0 Then
                w.Write(bytes.Length)
                w.Write(bytes)
            End If
            w.Write(0)
        ElseIf TypeOf value Is DBNull OrElse value Is Nothing Then
            w.Write(CByte(0))
        ElseIf kind = TdsKind.Float Then
            w.Write(CByte(8))
            w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
        ElseIf kind = TdsKind.Int8 Then
            w.Write(CByte(8))
            w.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture))
        Else
            w.Write(CByte(4))
            w.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture))
        End If
    End Sub
End Module

' Part of the SQL Server stand-in: the shipping database itself, kept in SQLite through
' Mono.Data.Sqlite. It creates the tables from schema.sql, runs the program's SQL after changing
' only what SQLite lacks, and carries out the stored procedures written in procedures.sql.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' What one statement gave: its columns and rows, or (Columns Nothing) the rows it changed.
''' </summary>
Public Class ResultSet
    Public Columns As String()
    Public DeclaredTypes As String()
    Public Rows As New List(Of Object())
    Public RecordsAffected As Integer
End Class

Public Class Database
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Opens the database file (":memory:" for a fresh one each start), creates the tables that
    ''' are missing and reads the procedures. Both .sql files lie beside the program.
    ''' </summary>
    Public Sub New(ByVal file As String)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        connection = New SqliteConnection("Data Source=" & file)
        connection.Open()
        Run(IO.File.ReadAllText(Path.Combine(folder, "schema.sql")), New Dictionary(Of String, Object))
        Dim name As String = Nothing
        For Each line As String In IO.File.ReadAllLines(Path.Combine(folder, "procedures.sql"))
            If line.StartsWith("-- PROCEDURE ") Then
                name = line.Substring(13).Trim()
                procedures(name) = ""
            ElseIf name IsNot Nothing Then
                procedures(name) &= line & vbLf
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the program's SQL: the [dbo]. prefix goes, and TOP n becomes LIMIT n (inside a scalar
    ''' subquery SQLite takes the first row anyway).
    ''' </summary>
    Public Function Execute(ByVal sql As String, ByVal values As Dictionary(Of String, Object)) As List(Of ResultSet)
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
        Dim top As Match = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\btop\s+\d+\s", "", RegexOptions.IgnoreCase)
        If top.Success Then sql &= " LIMIT " & top.Groups(1).Value
        Return Run(sql, values)
    End Function

    ''' <summary>
    ''' Runs a stored procedure from procedures.sql with the parameters sent; a parameter it names
    ''' but that was not sent is NULL. A result set whose columns all name output parameters sets
    ''' those parameters instead of going back to the caller.
    ''' </summary>
    Public Function CallProcedure(ByVal name As String, ByVal values As Dictionary(Of String, Object)) As List(Of ResultSet)
        If Not procedures.ContainsKey(name) Then Throw New ArgumentException("Could not find stored procedure '" & name & "'.")
        Dim results As New List(Of ResultSet)
        For Each result As ResultSet In Run(procedures(name), values)
            If result.Columns IsNot Nothing AndAlso result.Columns.All(Function(c) values.ContainsKey("@" & c)) Then
                For Each row As Object() In result.Rows
                    For c As Integer = 0 To result.Columns.Length - 1
                        values("@" & result.Columns(c)) = row(c)
                    Next
                Next
            ElseIf result.Columns IsNot Nothing Then
                results.Add(result)
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Runs each statement of a script in turn, one at a time for all connections.
    ''' </summary>
    Private Function Run(ByVal script As String, ByVal values As Dictionary(Of String, Object)) As List(Of ResultSet)
        Dim results As New List(Of ResultSet)
        SyncLock connection
            For Each statement As String In script.Split(";"c)
                If statement.Trim().Length = 0 Then Continue For
                Using command As New SqliteCommand(statement, connection)
                    For Each parameter As String In Regex.Matches(statement, "@\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct()
                        Dim value As Object = Nothing
                        values.TryGetValue(parameter, value)
                        command.Parameters.AddWithValue(parameter, Bindable(value))
                    Next
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Dim result As New ResultSet()
                        If reader.FieldCount > 0 Then
                            result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray()
                            result.DeclaredTypes = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetDataTypeName(i)).ToArray()
                            While reader.Read()
                                Dim row(reader.FieldCount - 1) As Object
                                reader.GetValues(row)
                                result.Rows.Add(row)
                            End While
                        End If
                        result.RecordsAffected = Math.Max(reader.RecordsAffected, 0)
                        results.Add(result)
                    End Using
                End Using
            Next
        End SyncLock
        Return results
    End Function

    ''' <summary>
    ''' Dates are kept as text that sorts and compares as SQL Server's datetime does; decimals as
    ''' REAL; everything else as it came.
    ''' </summary>
    Private Shared Function Bindable(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function
End Class

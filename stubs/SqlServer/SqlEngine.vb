' Part of the SQL Server stand-in: runs T-SQL statements on SQLite, translating what SQLite reads
' differently (SELECT TOP n, the dbo. prefix, the SET statements of SqlClient), and runs the
' stored procedures that the schema script defines.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>One column of a result: its name, TDS type and length, and whether it is a key.</summary>
Public Class ResultColumn
    Public Name As String
    Public TdsType As Byte
    Public Length As Integer
    Public IsKey As Boolean
    Public IsBaseColumn As Boolean
End Class

''' <summary>What one statement gives back: columns and rows for a query, else a row count.</summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public TableName As String
    Public Count As Long = -1
    Public Command As Integer
End Class

''' <summary>SET FMTONLY and SET NO_BROWSETABLE, kept for each client connection.</summary>
Public Class SessionOptions
    Public FmtOnly As Boolean
    Public Browse As Boolean
End Class

Public Class StoredProcedure
    Public Parameters As New List(Of String)
    Public Body As String
End Class

Public Class SqlEngine
    Public Const TdsInt As Byte = &H26, TdsBit As Byte = &H68, TdsFloat As Byte = &H6D
    Public Const TdsVarChar As Byte = &HA7, TdsNVarChar As Byte = &HE7

    Private ReadOnly _connection As SqliteConnection
    Private ReadOnly _procedures As New Dictionary(Of String, StoredProcedure)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _lock As New Object

    Public Sub New(ByVal databaseFile As String, ByVal schemaScript As String)
        Dim isNew As Boolean = Not File.Exists(databaseFile)
        _connection = New SqliteConnection("Data Source=" & databaseFile & ";Version=3")
        _connection.Open()
        For Each batch As String In Regex.Split(File.ReadAllText(schemaScript), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim proc As Match = Regex.Match(batch, "^\s*CREATE\s+PROCEDURE\s+(?:dbo\.)?(\w+)(.*?)\s+AS\s+(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If proc.Success Then
                Dim definition As New StoredProcedure With {.Body = proc.Groups(3).Value}
                For Each parameter As Match In Regex.Matches(proc.Groups(2).Value, "@\w+")
                    definition.Parameters.Add(parameter.Value)
                Next
                _procedures(proc.Groups(1).Value) = definition
            ElseIf isNew Then
                ' SQL Server's default collation compares text without regard to case.
                Dim ddl As String = Regex.Replace(batch, "(\bn?(?:var)?char\s*\(\s*\d+\s*\))", "$1 COLLATE NOCASE", RegexOptions.IgnoreCase)
                Execute(ddl, New Dictionary(Of String, Object), New SessionOptions)
            End If
        Next
    End Sub

    ''' <summary>Runs a batch of statements; a failing statement throws SqliteException.</summary>
    Public Function Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal options As SessionOptions) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        SyncLock _lock
            For Each statement As String In SplitStatements(sql)
                Dim setting As Match = Regex.Match(statement, "^\s*SET\s+(\w+)\s+(ON|OFF)\s*$", RegexOptions.IgnoreCase)
                If setting.Success Then
                    Dim isOn As Boolean = setting.Groups(2).Value.ToUpper() = "ON"
                    ' Only FMTONLY and NO_BROWSETABLE take effect here; any other SET name ON or
                    ' OFF, such as NOCOUNT, is accepted and ignored, whereas SQL Server applies it
                    ' (SET NOCOUNT ON drops the row counts from DONE tokens).
                    Select Case setting.Groups(1).Value.ToUpper()
                        Case "FMTONLY" : options.FmtOnly = isOn
                        Case "NO_BROWSETABLE" : options.Browse = isOn
                    End Select
                    results.Add(New StatementResult)
                    Continue For
                End If
                ' SELECT @p = expression ... (in a procedure): the first value of the query is assigned to @p.
                Dim assignment As Match = Regex.Match(statement, "^\s*SELECT\s+(@\w+)\s*=\s*(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                If assignment.Success Then
                    Dim result As StatementResult = RunStatement("SELECT " & assignment.Groups(2).Value, parameters, New SessionOptions)
                    ' When the query gives several rows this keeps the first, while SQL Server
                    ' leaves the variable with the value of the last row; with no rows both leave
                    ' it unchanged.
                    If result.Rows.Count > 0 Then parameters(assignment.Groups(1).Value) = result.Rows(0)(0)
                Else
                    results.Add(RunStatement(statement, parameters, options))
                End If
            Next
        End SyncLock
        Return results
    End Function

    ''' <summary>Runs a stored procedure of the schema script; OUTPUT parameters are set in parameters.</summary>
    Public Function ExecuteProcedure(ByVal name As String, ByVal parameters As Dictionary(Of String, Object), ByVal options As SessionOptions) As List(Of StatementResult)
        Dim definition As StoredProcedure = Nothing
        If Not _procedures.TryGetValue(Regex.Replace(name, "^(\[?dbo\]?\.)", "", RegexOptions.IgnoreCase), definition) Then
            Throw New SqliteException("Could not find stored procedure '" & name & "'.")
        End If
        For Each parameter As String In definition.Parameters
            ' A parameter the call leaves out becomes NULL here; SQL Server instead uses the
            ' default declared in the procedure, or fails when none is declared.
            If Not parameters.ContainsKey(parameter) Then parameters(parameter) = DBNull.Value
        Next
        Return Execute(definition.Body, parameters, options)
    End Function

    Private Function RunStatement(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object), ByVal options As SessionOptions) As StatementResult
        Dim sql As String = Regex.Replace(statement.Trim(), "\[?\bdbo\]?\.", "", RegexOptions.IgnoreCase)
        Dim top As Match = Regex.Match(sql, "^SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
        Dim result As New StatementResult
        Using command As New SqliteCommand(sql, _connection)
            For Each parameter As KeyValuePair(Of String, Object) In parameters
                If Regex.IsMatch(sql, Regex.Escape(parameter.Key) & "\b", RegexOptions.IgnoreCase) Then
                    command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                End If
            Next
            Dim verb As String = sql.Split({" "c, vbCr(0), vbLf(0), vbTab(0)}, 2)(0).ToUpper()
            If verb = "SELECT" Or verb = "PRAGMA" Then
                Using reader As SqliteDataReader = command.ExecuteReader()
                    result.Columns = New List(Of ResultColumn)
                    While Not options.FmtOnly AndAlso reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        result.Rows.Add(values)
                    End While
                    For i As Integer = 0 To reader.FieldCount - 1
                        result.Columns.Add(DescribeColumn(reader.GetName(i), reader.GetDataTypeName(i), result.Rows, i))
                    Next
                End Using
                result.Command = &HC1
                result.Count = result.Rows.Count
                If options.Browse Then MarkBaseTable(sql, result)
            ElseIf Not options.FmtOnly Then
                result.Count = command.ExecuteNonQuery()
                result.Command = If(verb = "INSERT", &HC3, If(verb = "DELETE", &HC4, If(verb = "UPDATE", &HC5, 0)))
            End If
        End Using
        Return result
    End Function

    ''' <summary>Maps the declared SQLite type, or else the first value, to a TDS type.</summary>
    Private Shared Function DescribeColumn(ByVal name As String, ByVal declared As String, ByVal rows As List(Of Object()), ByVal index As Integer) As ResultColumn
        Dim column As New ResultColumn With {.Name = name}
        Dim decl As String = LCase(declared)
        If decl = "" Then
            Dim sample As Object = rows.Select(Function(r) r(index)).FirstOrDefault(Function(v) Not IsDBNull(v))
            decl = If(TypeOf sample Is Long Or TypeOf sample Is Integer, "bigint", If(TypeOf sample Is Double, "float", "nvarchar(4000)"))
        End If
        Dim size As Match = Regex.Match(decl, "\((\d+)\)")
        Dim chars As Integer = If(size.Success, CInt(size.Groups(1).Value), 4000)
        ' Only integer, bit, float and character types are told apart: datetime and decimal come
        ' out as varchar(4000), where SQL Server sends their own TDS types, and tinyint and
        ' smallint go out as 4-byte int rather than 1 or 2 bytes.
        If decl.Contains("bigint") Then
            column.TdsType = TdsInt : column.Length = 8
        ElseIf decl.Contains("int") Then
            column.TdsType = TdsInt : column.Length = 4
        ElseIf decl.Contains("bit") Then
            column.TdsType = TdsBit : column.Length = 1
        ElseIf decl.Contains("float") Or decl.Contains("real") Or decl.Contains("double") Then
            column.TdsType = TdsFloat : column.Length = 8
        ElseIf decl.StartsWith("n") Then
            column.TdsType = TdsNVarChar : column.Length = Math.Min(chars * 2, 8000)
        Else
            column.TdsType = TdsVarChar : column.Length = Math.Min(chars, 8000)
        End If
        Return column
    End Function

    ''' <summary>Names the base table of a one-table select and marks its key and base columns.</summary>
    Private Sub MarkBaseTable(ByVal sql As String, ByVal result As StatementResult)
        ' Only the first table after FROM is named, while SQL Server's browse-mode metadata lists
        ' every table of the query.
        Dim table As Match = Regex.Match(sql, "\bFROM\s+\[?(\w+)\]?", RegexOptions.IgnoreCase)
        If Not table.Success Then Return
        result.TableName = table.Groups(1).Value
        Dim info As StatementResult = RunStatement("PRAGMA table_info([" & result.TableName & "])", New Dictionary(Of String, Object), New SessionOptions)
        For Each column As ResultColumn In result.Columns
            Dim definition As Object() = info.Rows.FirstOrDefault(Function(r) String.Equals(CStr(r(1)), column.Name, StringComparison.OrdinalIgnoreCase))
            column.IsBaseColumn = definition IsNot Nothing
            column.IsKey = column.IsBaseColumn AndAlso CLng(definition(5)) > 0
        Next
    End Sub

    ''' <summary>Splits a batch at semicolons outside quoted text.</summary>
    Private Shared Function SplitStatements(ByVal sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim quoted As Boolean = False
        For Each c As Char In sql
            If c = "'"c Then quoted = Not quoted
            If c = ";"c And Not quoted Then
                statements.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
        Next
        statements.Add(current.ToString())
        Return statements.Where(Function(s) s.Trim() <> "").ToList()
    End Function
End Class

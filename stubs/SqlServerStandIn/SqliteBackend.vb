' Part of the SQL Server stand-in (not SQL Server): runs T-SQL on one in-memory SQLite database,
' after turning the T-SQL forms that the library and its schema use into SQLite's.
Imports Mono.Data.Sqlite

''' <summary>
''' What one statement gave: its columns and rows when it returned a result set, and the number of
''' rows it returned or changed (-1 when it changes none, as CREATE TABLE).
''' </summary>
Public Class StatementResult
    Public Columns As String()
    Public Rows As New List(Of Object())
    Public RowCount As Integer
End Class

Public Class SqliteBackend

    Private ReadOnly cn As New SqliteConnection("Data Source=:memory:")

    ''' <summary>Held by a session while it runs one request.</summary>
    Public ReadOnly Lock As New Object()

    Private Shared ReadOnly Rewrites As String(,) = {
        {"\bgetdate\s*\(\s*\)", "datetime('now', 'localtime')"},
        {"\bconvert\s*\(\s*n?varchar\s*,\s*([\w.\[\]]+)\s*,\s*120\s*\)", "strftime('%Y-%m-%d %H:%M:%S', $1)"},
        {"\bscope_identity\s*\(\s*\)", "last_insert_rowid()"},
        {"\bdelete\s+(?!from\b)", "delete from "},
        {"\binformation_schema\.tables\b", "(select name as TABLE_NAME, 'dbo' as TABLE_SCHEMA, 'BASE TABLE' as TABLE_TYPE from sqlite_master where type = 'table')"}}

    Private Shared ReadOnly TableRewrites As String(,) = {
        {"\bint\s+identity\s*(\(\s*\d+\s*,\s*\d+\s*\))?\s+primary\s+key", "integer primary key autoincrement"},
        {"\(\s*max\s*\)", ""},
        {"\b(n?var)?char\b(\s*\(\s*\d+\s*\))?", "$0 collate nocase"}}

    Public Sub New()
        cn.Open()
    End Sub

    ''' <summary>Runs a script whose batches are separated by GO lines.</summary>
    Public Sub RunScript(script As String)
        For Each batch As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Execute(batch, New Dictionary(Of String, Object))
        Next
    End Sub

    Public Sub BeginTransaction()
        Execute("begin transaction", New Dictionary(Of String, Object))
    End Sub

    Public Sub EndTransaction(commit As Boolean)
        Execute(If(commit, "commit", "rollback"), New Dictionary(Of String, Object))
    End Sub

    ''' <summary>
    ''' Runs each statement of the batch in turn with the parameters it names. A failing statement
    ''' throws; the results of those before it are lost with it.
    ''' </summary>
    Public Function Execute(batch As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        For Each statement As String In SplitStatements(batch)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = Translate(statement)
                For Each p As KeyValuePair(Of String, Object) In parameters
                    If Regex.IsMatch(cmd.CommandText, Regex.Escape(p.Key) & "\b", RegexOptions.IgnoreCase) Then
                        cmd.Parameters.Add(New SqliteParameter(p.Key, p.Value))
                    End If
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim result As New StatementResult()
                    If reader.FieldCount > 0 Then
                        result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray()
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            result.Rows.Add(row)
                        End While
                        result.RowCount = result.Rows.Count
                    Else
                        result.RowCount = reader.RecordsAffected
                    End If
                    results.Add(result)
                End Using
            End Using
        Next
        Return results
    End Function

    Private Shared Function Translate(statement As String) As String
        For i As Integer = 0 To Rewrites.GetLength(0) - 1
            statement = Regex.Replace(statement, Rewrites(i, 0), Rewrites(i, 1), RegexOptions.IgnoreCase)
        Next
        If Regex.IsMatch(statement, "^\s*create\s+table\b", RegexOptions.IgnoreCase) Then
            For i As Integer = 0 To TableRewrites.GetLength(0) - 1
                statement = Regex.Replace(statement, TableRewrites(i, 0), TableRewrites(i, 1), RegexOptions.IgnoreCase)
            Next
        End If
        Return statement
    End Function

    ''' <summary>Splits at semicolons outside quotes and drops empty statements and -- comments.</summary>
    Private Shared Function SplitStatements(batch As String) As List(Of String)
        batch = Regex.Replace(batch, "--[^\r\n]*", "")
        Dim statements As New List(Of String)
        Dim current As New StringBuilder()
        Dim quoted As Boolean = False
        For Each c As Char In batch
            If c = "'"c Then quoted = Not quoted
            If c = ";"c AndAlso Not quoted Then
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

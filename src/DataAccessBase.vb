''' <summary>
''' The data access object over System.Data.SqlClient. Each call opens its own connection from the
''' connection string.
''' </summary>
Friend Class DataAccessBase
    Implements IDataAccess

    ''' <summary>
    ''' Kept as given. No connection is held between calls, so each method below opens and disposes
    ''' its own SqlConnection.
    ''' </summary>
    Private ReadOnly connectionString As String

    ''' <summary>
    ''' Private, so instances come only from GetInstance.
    ''' </summary>
    Private Sub New(connectionString As String)
        Me.connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Returns a new object on every call. Two calls with the same string share nothing but that
    ''' string.
    ''' </summary>
    Public Shared Function GetInstance(connectionString As String) As DataAccessBase
        Return New DataAccessBase(connectionString)
    End Function


    ''' <summary>
    ''' The command is bound to a new connection that is closed and disposed once ExecuteNonQuery
    ''' returns or throws. A command already bound to another connection is rebound here.
    ''' </summary>
    Public Sub Execute(cmd As IDbCommand) Implements IDataAccess.Execute
        Using cn As New System.Data.SqlClient.SqlConnection(connectionString)
            cn.Open()
            cmd.Connection = cn
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Runs every command on one connection in one transaction; on failure it rolls back and
    ''' rethrows.
    ''' </summary>
    Public Sub ExecuteInTransaction(commands() As IDbCommand) Implements IDataAccess.ExecuteInTransaction
        ' All commands share this one connection, which is what lets them join the single
        ' transaction begun below.
        Using cn As New System.Data.SqlClient.SqlConnection(connectionString)
            cn.Open()
            Using tr As IDbTransaction = cn.BeginTransaction()
                Try
                    For Each cmd As IDbCommand In commands
                        cmd.Connection = cn
                        ' SqlClient requires a command on a connection with a pending local
                        ' transaction to name that transaction, so setting the connection alone is
                        ' not enough.
                        cmd.Transaction = tr
                        cmd.ExecuteNonQuery()
                    Next
                    ' Reached only after every command has run. An empty array commits an empty
                    ' transaction.
                    tr.Commit()
                Catch
                    ' Undoes the commands that already ran, then Throw rethrows the original
                    ' exception with its stack trace intact. If Rollback itself throws, that
                    ' exception replaces the original.
                    tr.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub


    Public Function GetDataTable(cmd As IDbCommand) As DataTable Implements IDataAccess.GetDataTable
        Using cn As New System.Data.SqlClient.SqlConnection(connectionString)
            ' There is no Open call because SqlDataAdapter.Fill opens a closed connection and
            ' closes it again when done.
            cmd.Connection = cn
            Dim dt As New DataTable()
            ' Because of this cast, only SqlCommand objects are accepted. Any other IDbCommand
            ' throws InvalidCastException here.
            Using adapter As New System.Data.SqlClient.SqlDataAdapter(CType(cmd, System.Data.SqlClient.SqlCommand))
                adapter.Fill(dt)
            End Using
            Return dt
        End Using
    End Function


    ''' <summary>
    ''' DBNull gives replaceNullWith; any other value is converted to T, so Integer reads int,
    ''' bigint and numeric columns and Date reads the text of convert(varchar, ..., 120).
    ''' </summary>
    Public Function Pull(Of T)(row As DataRow, columnName As String, replaceNullWith As T) As T Implements IDataAccess.Pull
        ' The null check must come first because Convert.ChangeType cannot turn DBNull into a
        ' value type such as Integer.
        If IsNull(row, columnName) Then Return replaceNullWith
        ' InvariantCulture makes text parsing independent of the machine's locale. A column
        ' holding the Long 42 read as Integer gives 42, and the text 3.5 read as Double gives 3.5
        ' whatever the current culture's decimal separator.
        Return CType(Convert.ChangeType(row(columnName), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
    End Function

    Public Function Pull(Of T)(row As DataRow, columnName As String) As T Implements IDataAccess.Pull
        ' Nothing passed as T becomes T's default, so a null column gives 0 for Integer, False for
        ' Boolean and Nothing for String.
        Return Pull(Of T)(row, columnName, Nothing)
    End Function

    Public Function Pull(Of T)(dt As DataTable, rowIndex As Integer, columnName As String, replaceNullWith As T) As T Implements IDataAccess.Pull
        Return Pull(Of T)(dt.Rows(rowIndex), columnName, replaceNullWith)
    End Function

    Public Function Pull(Of T)(dt As DataTable, rowIndex As Integer, columnName As String) As T Implements IDataAccess.Pull
        Return Pull(Of T)(dt.Rows(rowIndex), columnName, Nothing)
    End Function

    Public Function Pull(Of T)(dt As DataTable, columnName As String, replaceNullWith As T) As T Implements IDataAccess.Pull
        ' The overloads without a row index read row 0, so an empty table throws instead of
        ' returning the default.
        Return Pull(Of T)(dt.Rows(0), columnName, replaceNullWith)
    End Function

    Public Function Pull(Of T)(dt As DataTable, columnName As String) As T Implements IDataAccess.Pull
        Return Pull(Of T)(dt.Rows(0), columnName, Nothing)
    End Function

    ''' <summary>
    ''' The String overloads only fix T to String, so callers can omit the type argument.
    ''' </summary>
    Public Function Pull(row As DataRow, columnName As String, replaceNullWith As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(row, columnName, replaceNullWith)
    End Function

    Public Function Pull(row As DataRow, columnName As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(row, columnName, Nothing)
    End Function

    Public Function Pull(dt As DataTable, rowIndex As Integer, columnName As String, replaceNullWith As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(dt.Rows(rowIndex), columnName, replaceNullWith)
    End Function

    Public Function Pull(dt As DataTable, rowIndex As Integer, columnName As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(dt.Rows(rowIndex), columnName, Nothing)
    End Function

    Public Function Pull(dt As DataTable, columnName As String, replaceNullWith As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(dt.Rows(0), columnName, replaceNullWith)
    End Function

    Public Function Pull(dt As DataTable, columnName As String) As String Implements IDataAccess.Pull
        Return Pull(Of String)(dt.Rows(0), columnName, Nothing)
    End Function


    ''' <summary>
    ''' The column's value in every row, in row order.
    ''' </summary>
    Public Function PullList(Of T)(dt As DataTable, columnName As String) As List(Of T) Implements IDataAccess.PullList
        ' Each DBNull cell becomes T's default, so a list of Integer turns nulls into 0 and cannot
        ' tell them from real zeros. An empty table gives an empty list.
        Return dt.Rows.Cast(Of DataRow)().Select(Function(row) Pull(Of T)(row, columnName)).ToList()
    End Function

    Public Function PullList(dt As DataTable, columnName As String) As List(Of String) Implements IDataAccess.PullList
        Return PullList(Of String)(dt, columnName)
    End Function


    Public Function IsNull(row As DataRow, columnName As String) As Boolean Implements IDataAccess.IsNull
        ' DataRow.IsNull looks the column up by name, so a name the table lacks throws instead of
        ' returning True.
        Return row.IsNull(columnName)
    End Function

    Public Function IsNull(dt As DataTable, rowIndex As Integer, columnName As String) As Boolean Implements IDataAccess.IsNull
        Return IsNull(dt.Rows(rowIndex), columnName)
    End Function

    Public Function IsNull(dt As DataTable, columnName As String) As Boolean Implements IDataAccess.IsNull
        Return IsNull(dt.Rows(0), columnName)
    End Function

End Class

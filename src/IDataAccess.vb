' Declares a Friend contract for working with ADO.NET commands and their results. It has members
' that take one IDbCommand or an array of them, one that returns a DataTable, and a family of
' Pull, PullList and IsNull helpers that read a named column from a DataTable or a DataRow. Each
' helper comes in a generic form and a String form, so a caller can pick a typed read or a text
' read without casting.
Imports System.Data

Friend Interface IDataAccess

  Sub Execute(ByVal cmd As IDbCommand)

  Sub ExecuteInTransaction(ByVal commands() As IDbCommand)

  Function GetDataTable(ByVal cmd As IDbCommand) As DataTable

  '----------------
  Function Pull(Of T)(ByVal dt As DataTable, ByVal rowIndex As Integer, ByVal columnName As String, ByVal replaceNullWith As T) As T
  Function Pull(Of T)(ByVal dt As DataTable, ByVal rowIndex As Integer, ByVal columnName As String) As T
  Function Pull(Of T)(ByVal dt As DataTable, ByVal columnName As String, ByVal replaceNullWith As T) As T
  Function Pull(Of T)(ByVal dt As DataTable, ByVal columnName As String) As T

  Function Pull(Of T)(ByVal row As DataRow, ByVal columnName As String, ByVal replaceNullWith As T) As T
  Function Pull(Of T)(ByVal row As DataRow, ByVal columnName As String) As T


  ''' <summary>
  ''' The String overloads mirror the generic Pull overloads one for one, with the replaceNullWith
  ''' fallback typed as String.
  ''' </summary>
  Function Pull(ByVal dt As DataTable, ByVal rowIndex As Integer, ByVal columnName As String, ByVal replaceNullWith As String) As String
  Function Pull(ByVal dt As DataTable, ByVal rowIndex As Integer, ByVal columnName As String) As String
  Function Pull(ByVal dt As DataTable, ByVal columnName As String, ByVal replaceNullWith As String) As String
  Function Pull(ByVal dt As DataTable, ByVal columnName As String) As String

  Function Pull(ByVal row As DataRow, ByVal columnName As String, ByVal replaceNullWith As String) As String
  Function Pull(ByVal row As DataRow, ByVal columnName As String) As String

  ''' <summary>
  ''' PullList keeps the same generic/String split but takes only a table and a column name, and
  ''' returns a List rather than a single value.
  ''' </summary>
  Function PullList(Of T)(ByVal dt As DataTable, ByVal columnName As String) As List(Of T)
  Function PullList(ByVal dt As DataTable, ByVal columnName As String) As List(Of String)
  '----------------

  Function IsNull(ByVal dt As DataTable, ByVal rowIndex As Integer, ByVal columnName As String) As Boolean
  Function IsNull(ByVal dt As DataTable, ByVal columnName As String) As Boolean
  Function IsNull(ByVal row As DataRow, ByVal columnName As String) As Boolean

End Interface

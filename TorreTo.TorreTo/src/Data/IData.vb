' Data-access contract: raw query text returns a table, one row, one value or an affected-row
' count. The Simple* members take a table name, field and value arrays and optional clauses. The
' connection members expose the link those calls use.
Imports System.Data
Imports System.Data.Common

Namespace Data

    Public Interface IData

        Function GetDataTable(ByVal Query As String) As DataTable
        Function GetDataRow(ByVal Query As String) As DataRow
        Function GetDataValue(ByVal Query As String) As Object
        Function ExecuteNonQuery(ByVal Expression As String) As Integer

        ''' <summary>
        ''' Only Table is required: Fields defaults to Nothing, and Where and OrderBy default to
        ''' empty strings.
        ''' </summary>
        Function SimpleQuery(ByVal Table As String, Optional ByVal Fields() As String = Nothing, Optional ByVal Where As String = "", Optional ByVal OrderBy As String = "") As DataTable
        Function SimpleUpdate(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String, Optional ByVal Where As String = "") As Boolean
        Function SimpleDelete(ByVal Table As String, Optional ByVal Where As String = "") As Boolean
        Function SimpleInsert(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String) As Boolean


        ReadOnly Property Connection() As DbConnection
        Property ConnectionString() As String
        ReadOnly Property Database() As Datahandler.Databases

    End Interface
End Namespace

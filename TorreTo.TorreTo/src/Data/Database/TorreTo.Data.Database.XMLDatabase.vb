Imports System.Data
Imports TorreTo.TorreTo.File

Namespace Data.Database
    ''' <summary>
    ''' XML Database Handler class
    ''' </summary>
    ''' <remarks></remarks>
    Public Class XML
        Implements IData

        Private m_fileName As String = ""

        ''' <summary>
        ''' Returns the ConnectionString
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shadows Property ConnectionString() As String Implements IData.ConnectionString
            Get
                Return m_fileName
            End Get
            Set(ByVal Value As String)
                m_fileName = Value
            End Set
        End Property

        ''' <summary>
        ''' Not yet implemented
        ''' </summary>
        ''' <param name="Expression"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteNonQuery(ByVal Expression As String) As Integer Implements IData.ExecuteNonQuery
            Throw New Exceptions.GenericException("XML ExecuteNonQuery is not yet supported", "TorreTo.Data.Database.XML.vb")
        End Function

        ''' <summary>
        ''' Returns the first DataRow matching the filter
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Query is one or more filters in the following syntax:
        ''' COLUMNNAME filter VALUE [and COLUMNNAME filter VALUE][and COLUMNNAME filter VALUE][...]
        ''' -- Valid Filters are:
        ''' Filter, Contents
        ''' '=' ,   is
        ''' '&lt;', is less than
        ''' '>' ,   is greater than
        ''' '&lt;>', is not
        ''' '>=', is equal or greater than
        ''' '&lt;=', is equal or less than
        ''' 'like', contains
        ''' These filters can be fused with [and]
        ''' </remarks>
        Public Function GetDataRow(ByVal Query As String) As System.Data.DataRow Implements IData.GetDataRow
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)
            Dim tb As DataTable = ds.Tables.Item(0)
            Dim found() As DataRow = tb.Select(Query)
            Dim row As DataRow = Nothing
            If found.Length > 0 Then row = found(0)
            ds = Nothing
            _xml = Nothing
            tb = Nothing
            Return row
        End Function

        ''' <summary>
        ''' Returns a DataTable containing the returned Records
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        Public Function GetDataTable(ByVal Query As String) As System.Data.DataTable Implements IData.GetDataTable
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)
            Dim tb As DataTable = ds.Tables.Item(0)
            Dim newtb As New DataTable
            For Each col As DataColumn In tb.Columns
                newtb.Columns.Add(col.ColumnName, col.DataType)
            Next
            For Each row As DataRow In tb.Select(Query)
                newtb.ImportRow(row)
            Next
            ds = Nothing
            _xml = Nothing
            tb = Nothing
            Return newtb
        End Function

        ''' <summary>
        ''' Executes the query and returns the value of the first column of the first row found 
        ''' </summary>
        ''' <param name="Query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDataValue(ByVal Query As String) As Object Implements IData.GetDataValue
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)
            Dim tb As DataTable = ds.Tables.Item(0)
            Dim found() As DataRow = tb.Select(Query)
            Dim val As Object = Nothing
            If found.Length > 0 Then val = found(0).Item(0)
            ds = Nothing
            _xml = Nothing
            tb = Nothing
            Return val
        End Function

        ''' <summary>
        ''' Executes a simple deletion.
        ''' Table argument is not used because the XML file has only one table.
        ''' </summary>
        ''' <param name="Table"></param>
        ''' <param name="Where">Filter to use.</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' see GetDataRow for information about the filter syntax.
        ''' Returns always true.
        ''' </remarks>
        Public Function SimpleDelete(ByVal Table As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleDelete
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)

            Dim rows() As DataRow = ds.Tables.Item(0).Select(Where)
            For Each row As DataRow In rows
                ds.Tables.Item(0).Rows.Remove(row)
            Next

            ds.AcceptChanges()
            ds.WriteXml(Me.m_fileName)
            ds = Nothing
            _xml = Nothing

            Return True
        End Function

        ''' <summary>
        ''' Executes a simple insertion.
        ''' Table argument is not used because the XML file have only one table.
        ''' </summary>
        ''' <param name="Table"></param>
        ''' <param name="Fields">Array of fields</param>
        ''' <param name="Values">Array of values</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Adds a new row filled with the given values. Fields must name every column of the table,
        ''' and the table must already contain at least one row.
        ''' Returns always true.
        ''' </remarks>
        Public Function SimpleInsert(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String) As Boolean Implements IData.SimpleInsert
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)
            If Not (Fields.Length = ds.Tables.Item(0).Columns.Count) Or ds.Tables.Item(0).Rows.Count = 0 Then Throw New Exceptions.GenericException("Invalid number of columns on Insert", "TorreTo.Data.Database.XML.vb")

            Dim nrow As DataRow = ds.Tables.Item(0).NewRow()
            For Each fld As String In Fields
                nrow.Item(fld) = Values(Array.IndexOf(Fields, fld))
            Next
            ds.Tables.Item(0).Rows.Add(nrow)

            ds.AcceptChanges()
            ds.WriteXml(Me.m_fileName)

            ds = Nothing
            _xml = Nothing
            Return True

        End Function

        ''' <summary>
        ''' Executes a simple query.
        ''' Table argument is not used because the XML file have only one table.
        ''' </summary>
        ''' <param name="Table"></param>
        ''' <param name="Fields">array of fields to filter with</param>
        ''' <param name="Where">filter to use</param>
        ''' <param name="OrderBy">not used</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' see GetDataRow for a explanation about the filter syntax.
        ''' </remarks>
        Public Function SimpleQuery(ByVal Table As String, Optional ByVal Fields() As String = Nothing, Optional ByVal Where As String = "", Optional ByVal OrderBy As String = "") As System.Data.DataTable Implements IData.SimpleQuery
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)
            Dim newtb As New DataTable
            Dim has As Boolean = False

            For Each col As DataColumn In ds.Tables.Item(0).Columns
                newtb.Columns.Add(col.ColumnName, col.DataType)
            Next

            For Each row As DataRow In ds.Tables.Item(0).Select(Where)
                newtb.ImportRow(row)
            Next

            If Not Fields Is Nothing Then
                has = False
                Dim cols(newtb.Columns.Count - 1) As DataColumn
                newtb.Columns.CopyTo(cols, 0)
                For Each col As DataColumn In cols
                    For Each fld As String In Fields
                        If col.ColumnName = fld Then
                            has = True
                        End If
                    Next
                    If Not (has) Then
                        newtb.Columns.Remove(col)
                    Else
                        has = False
                    End If
                Next
            End If


            ds = Nothing
            _xml = Nothing
            Return newtb
        End Function

        ''' <summary>
        ''' Executes a simple update
        ''' Table argument is not used because the XML file has only one table.
        ''' </summary>
        ''' <param name="Table"></param>
        ''' <param name="Fields">array with fields to be updated</param>
        ''' <param name="Values">array with corresponding values</param>
        ''' <param name="Where">filter to use</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' Uses the selected rows to replace its values with the new parameters. Post execution the XML file will have the same rows but replaced values
        ''' Returns always true.
        ''' </remarks>
        Public Function SimpleUpdate(ByVal Table As String, ByVal Fields() As String, ByVal Values() As String, Optional ByVal Where As String = "") As Boolean Implements IData.SimpleUpdate
            Dim _xml As New File.XML(Me.m_fileName, "")
            Dim ds As New DataSet
            ds.ReadXml(Me.m_fileName)

            For Each row As DataRow In ds.Tables.Item(0).Select(Where)
                For Each fld As String In Fields
                    row.Item(fld) = Values(Array.IndexOf(Fields, fld))
                Next
            Next

            ds.AcceptChanges()
            ds.WriteXml(Me.m_fileName)

            ds = Nothing
            _xml = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Returns the database type.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Database() As Datahandler.Databases Implements IData.Database
            Get
                Return Datahandler.Databases.XML
            End Get
        End Property

        Public ReadOnly Property Connection() As System.Data.Common.DbConnection Implements IData.Connection
            Get
                Throw New NotSupportedException("XML Connections are not supported")
            End Get
        End Property

    End Class
End Namespace

Imports System.Data.Common
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports TorreTo.Base

Namespace Global.TorreTo.Data

    ''' <summary>
    ''' An object stored as one row of a table. Its QueryBuilder's schema rows say which property holds
    ''' which column; Load, Save and Delete build their SQL from them and take values as parameters.
    ''' Constructors touch no database. Subclasses override the members below and call MyBase.
    ''' </summary>
    Public MustInherit Class DataObject
        Implements IDisposable

        Private m_IsLoaded As Boolean = False
        Private m_IsStored As Boolean = False
        Private m_NotLoaded As New List(Of String)

        Protected Sub New()
        End Sub

#Region " properties "

        ''' <summary>
        ''' The builder every query of the class starts from. The base one is empty; subclasses build on
        ''' it and add their table and rows.
        ''' </summary>
        Protected Overridable ReadOnly Property BaseQueryBuilder() As QueryBuilder
            Get
                Return New QueryBuilder
            End Get
        End Property

        ''' <summary>
        ''' A new copy of the class's builder, for the caller to extend.
        ''' </summary>
        Public ReadOnly Property QueryBuilder() As QueryBuilder
            Get
                Return New QueryBuilder(BaseQueryBuilder)
            End Get
        End Property

        ''' <summary>
        ''' True until the object has been loaded or saved.
        ''' </summary>
        Public Overridable ReadOnly Property IsNew() As Boolean
            Get
                Return Not m_IsStored
            End Get
        End Property

        ''' <summary>
        ''' True once the object has been filled from its stored row.
        ''' </summary>
        Public ReadOnly Property IsLoaded() As Boolean
            Get
                Return m_IsLoaded
            End Get
        End Property

        Protected ReadOnly Property Connection() As Connectivity.Connection
            Get
                Return New Connectivity.Connection
            End Get
        End Property

#End Region

#Region " loading "

        ''' <summary>
        ''' Reads the object's row by its key and fills the object from it; with LoadAll its associated
        ''' objects are loaded too. Nothing changes when no row is found.
        ''' </summary>
        Public Overridable Sub Load(ByVal LoadAll As Boolean)
            Dim qb As QueryBuilder = Me.QueryBuilder
            Dim key As DataRow = KeyRow(qb)
            If key Is Nothing Then Return
            Dim value As Object = ValueConverter.ToData(GetValue(PropertyName(key)))
            If value Is DBNull.Value Then Return
            qb.AppendWhere(qb.GetQualifiedColumn(CStr(key("Column"))) & "=@__key")
            Using dt As DataTable = Connection.ExecuteDataTable(qb.GetSelectQuery(), New SqlParameter("@__key", value))
                If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
                    Fill(dt.Rows(0))
                    If LoadAll Then LoadAssociatedObjects()
                End If
            End Using
        End Sub

        Protected Sub DoLoad()
            Load(False)
        End Sub

        ''' <summary>
        ''' Sets the properties from a row holding the columns of the select, the key first. NULL values
        ''' leave a property as it is, and the object counts as loaded without their columns.
        ''' </summary>
        Protected Sub Fill(ByVal row As DataRow)
            Dim rows As New List(Of DataRow)
            For Each dr As DataRow In BaseQueryBuilder.Schema.Rows
                If SchemaRules.IsLive(dr) AndAlso SchemaRules.IsFilled(dr) Then
                    If SchemaRules.IsKey(dr) Then rows.Insert(0, dr) Else rows.Add(dr)
                End If
            Next
            m_NotLoaded.Clear()
            ' Stored from the start, so a property set here that reads the object's children loads
            ' them by the key, which comes first, instead of taking the empty lists of a new object.
            m_IsStored = True
            For Each dr As DataRow In rows
                Dim value As Object = row(SchemaRules.ResultName(CStr(dr("Column"))))
                If value IsNot DBNull.Value Then SetValue(PropertyName(dr), value) Else m_NotLoaded.Add(PropertyName(dr))
            Next
            m_IsLoaded = True
        End Sub

        Public Overridable Sub LoadAssociatedObjects()
        End Sub

#End Region

#Region " saving and deleting "

        ''' <summary>
        ''' Inserts the row of a new object, else updates it; then, with SaveAll, saves the associated
        ''' objects. Returns False, leaving the object as it was, when the data source refuses the row.
        ''' </summary>
        Public Overridable Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean
            Dim insert As Boolean = IsNew
            Dim written As Boolean = False
            Dim writtenProperties As New List(Of String)
            Try
                Dim qb As QueryBuilder = Me.QueryBuilder
                Dim columns As New List(Of String)
                Dim parameters As New List(Of DbParameter)
                Dim key As DataRow = KeyRow(qb)
                For Each dr As DataRow In qb.Schema.Rows
                    If SchemaRules.IsLive(dr) AndAlso If(insert, SchemaRules.IsInserted(dr), SchemaRules.IsUpdated(dr)) Then
                        Dim column As String = CStr(dr("Column"))
                        If Not columns.Contains(column, StringComparer.OrdinalIgnoreCase) Then
                            Dim parameter As DbParameter = MakeParameter("@__p" & parameters.Count, PropertyName(dr))
                            ' An update leaves alone a column the object was loaded without while its property is empty.
                            If insert OrElse parameter.Value IsNot DBNull.Value OrElse Not m_NotLoaded.Contains(PropertyName(dr)) Then
                                columns.Add(column)
                                parameters.Add(parameter)
                                writtenProperties.Add(PropertyName(dr))
                            End If
                        End If
                    End If
                Next
                Dim sql As New StringBuilder
                If insert Then
                    sql.Append("INSERT INTO ").Append(qb.TableName).Append(" (").Append(String.Join(", ", columns.ToArray()))
                    sql.Append(") VALUES (").Append(String.Join(", ", parameters.ConvertAll(Function(p) p.ParameterName).ToArray())).Append(")")
                Else
                    If key Is Nothing OrElse columns.Count = 0 Then Return False
                    sql.Append("UPDATE ").Append(qb.TableName).Append(" SET ")
                    For i As Integer = 0 To columns.Count - 1
                        If i > 0 Then sql.Append(", ")
                        sql.Append(columns(i)).Append("=").Append(parameters(i).ParameterName)
                    Next
                    sql.Append(" WHERE ").Append(key("Column")).Append("=@__key")
                    parameters.Add(MakeParameter("@__key", PropertyName(key)))
                End If
                written = Connection.ExecuteNonQuery(sql.ToString(), parameters.ToArray()) > 0
            Catch ex As DbException
                Trace.WriteLine(ex.Message, "TorreTo.Data")
            End Try
            If Not written Then Return False
            m_IsStored = True
            m_NotLoaded.RemoveAll(AddressOf writtenProperties.Contains)
            If SaveAll Then SaveAssociatedObjects()
            Return True
        End Function

        Public Overridable Sub SaveAssociatedObjects()
        End Sub

        ''' <summary>
        ''' Deletes the object's row. Returns True when a row was deleted, False for a new object. The
        ''' associated objects are left to the subclasses.
        ''' </summary>
        Public Overridable Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
            If IsNew Then Return False
            Dim qb As QueryBuilder = Me.QueryBuilder
            Dim key As DataRow = KeyRow(qb)
            If key Is Nothing Then Return False
            Try
                Return Connection.ExecuteNonQuery("DELETE FROM " & qb.TableName & " WHERE " & CStr(key("Column")) & "=@__key", _
                    MakeParameter("@__key", PropertyName(key))) > 0
            Catch ex As DbException
                Trace.WriteLine(ex.Message, "TorreTo.Data")
                Return False
            End Try
        End Function

        Public Overridable Sub DeleteAssociatedObjects()
        End Sub

#End Region

#Region " other members "

        ''' <summary>
        ''' Copies the source's values into this object. The base copies nothing; the key and the parent
        ''' ID are never copied.
        ''' </summary>
        Public Sub Copy(ByVal Source As DataObject, Optional ByVal CopyAll As Boolean = True)
        End Sub

        ''' <summary>
        ''' Adds a schema row (column, property) for every public property of this object's class that
        ''' carries a DataFieldBinding attribute and has no row yet.
        ''' </summary>
        Protected Sub BindAttributes(ByVal qb As QueryBuilder)
            Dim bound As New List(Of String)
            For Each dr As DataRow In qb.Schema.Rows
                If SchemaRules.IsLive(dr) Then bound.Add(PropertyName(dr))
            Next
            For Each p As PropertyInfo In Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                Dim binding As DataFieldBindingAttribute = DirectCast(Attribute.GetCustomAttribute(p, GetType(DataFieldBindingAttribute), True), DataFieldBindingAttribute)
                If binding IsNot Nothing AndAlso Not bound.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then
                    qb.Schema.Rows.Add(binding.ColumnName, p.Name)
                    bound.Add(p.Name)
                End If
            Next
        End Sub

        Public Overridable Function DumpObject(Optional ByVal Indent As Integer = 0) As String
            Return New String(" "c, Math.Max(Indent, 0)) & Me.GetType().Name & Environment.NewLine
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region " reflection "

        Private Shared Function KeyRow(ByVal qb As QueryBuilder) As DataRow
            For Each dr As DataRow In qb.Schema.Rows
                If SchemaRules.IsLive(dr) AndAlso SchemaRules.IsKey(dr) AndAlso SchemaRules.IsPlainColumn(CStr(dr("Column"))) Then Return dr
            Next
            Return Nothing
        End Function

        Private Shared Function PropertyName(ByVal dr As DataRow) As String
            Return SchemaRules.PropertyName(dr)
        End Function

        ''' <summary>
        ''' The property of the most derived class with that name (a Shadows property hides the base one).
        ''' </summary>
        Friend Function FindProperty(ByVal Name As String) As PropertyInfo
            Dim t As Type = Me.GetType()
            While t IsNot Nothing
                For Each p As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    If String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso p.GetIndexParameters().Length = 0 Then Return p
                Next
                t = t.BaseType
            End While
            Throw New MissingMemberException(Me.GetType().FullName, Name)
        End Function

        Private Function GetValue(ByVal Name As String) As Object
            Return FindProperty(Name).GetValue(Me, Nothing)
        End Function

        Private Sub SetValue(ByVal Name As String, ByVal Value As Object)
            Dim p As PropertyInfo = FindProperty(Name)
            Dim setter As MethodInfo = p.GetSetMethod(True)
            If setter Is Nothing Then Return
            setter.Invoke(Me, New Object() {ValueConverter.FromData(Value, p.PropertyType)})
        End Sub

        Private Function MakeParameter(ByVal ParameterName As String, ByVal Name As String) As DbParameter
            Dim p As PropertyInfo = FindProperty(Name)
            Dim result As New SqlParameter(ParameterName, ValueConverter.ToData(p.GetValue(Me, Nothing)))
            result.DbType = ValueConverter.DataType(p.PropertyType)
            Return result
        End Function

#End Region

    End Class

End Namespace

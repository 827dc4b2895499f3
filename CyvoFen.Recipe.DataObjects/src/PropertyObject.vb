Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions

Imports System.ComponentModel

#Region " PropertyObject "
''' <summary>
''' Represents a generic object property. Provides base functionality for storing object properties in the database.
''' </summary>
Public Class PropertyObject
    Inherits NamedTimestampedObject

#Region " Member Variables "

    ''' <summary>
    ''' value of the ObjectId property
    ''' </summary>
    Private m_ObjectID As Guid = Guid.Empty

    ''' <summary>
    ''' value of the Value property
    ''' </summary>
    Private m_Value As String = String.Empty

    ''' <summary>
    ''' Separate from the base class builder. It holds the property table mapping for all
    ''' PropertyObject instances.
    ''' </summary>
    Private Shared m_QueryBuilder As TorreTo.Data.QueryBuilder = Nothing

#End Region

#Region " Frequently-used Properties "

    ''' <summary>
    ''' ID of the object that owns this property. It is used to identify the master object for this property.
    ''' </summary>
    <Category("Default"), _
         Browsable(True), _
         Description("GUID of the object that owns this property")> _
    Property ObjectID() As Guid
        Get
            Return m_ObjectID
        End Get
        Set(ByVal Value As Guid)
            m_ObjectID = Value
        End Set
    End Property

    ''' <summary>
    ''' Property value converted to string
    ''' </summary>
    <Category("Default"), _
    Browsable(True), _
    Description("Value of the property in string format"), _
    DataFieldBinding("PropertyValue")> _
    Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Constructor. Creates a new object
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The BaseQueryBuilder is used to form all data manipulation queries for the class.
    ''' It is created the first time it is requested.
    ''' </summary>
    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder

        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As TorreTo.Data.QueryBuilder
        'Start with the query builder from the base class
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        'add impleemented interface fields here
        With qb

            ' Only the table is replaced here. Columns and joins come from the base builder this
            ' one was constructed from.
            .Table = "[ECM.Properties]"

            ' ObjectId links each row to its owning object. Both this and PropertyName, which
            ' holds the inherited Name, are loaded, searched, listed and filtered.
            .Schema.Rows.Add("ObjectId", "ObjectID", ColumnFlags.LoadQuery + ColumnFlags.Searchable + ColumnFlags.DisplayList + ColumnFlags.Filterable)
            ' Value has no row here. It is bound to the PropertyValue column through its
            ' DataFieldBinding attribute.
            .Schema.Rows.Add("PropertyName", "Name", ColumnFlags.LoadQuery + ColumnFlags.Searchable + ColumnFlags.DisplayList + ColumnFlags.Filterable)

        End With

        Return qb
    End Function

    ''' <summary>
    ''' Converts Property variables to a string
    ''' </summary>
    Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sb As New System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            szIndent = szIndent.PadLeft(Indent)
        End If

        ' Base fields come first, then the owning object ID.
        sb.Append(MyBase.DumpObject(Indent))
        sb.AppendLine(szIndent & "Object ID: " & ObjectID.ToString)

        Return sb.ToString
    End Function

End Class
#End Region

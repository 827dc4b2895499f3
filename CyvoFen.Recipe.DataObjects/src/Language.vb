' Language maps a language record to the "Recipe.Languages" table. Its constructors either create
' an empty or named object, load an existing record by Guid, or fill from a DataRow already
' fetched. Persistence goes through BaseQueryBuilder, which builds a query definition on first
' use. That definition extends the base builder with the id, name and description columns, then
' binds attributed properties such as IsDefault.
Imports System
Imports TorreTo.Data

Public Class Language
    Inherits SystemObject

#Region "Variables"

    Private m_IsDefault As Boolean = False
    ''' <summary>
    ''' Shared by all Language instances, so the query definition is built at most once and then
    ''' reused.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub

    ''' <summary>
    ''' Calls Load straight after the base constructor takes the Guid, so the new instance already
    ''' holds its stored values.
    ''' </summary>
    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region

#Region "Properties"

    <DataFieldBindingAttribute("LanguageDefault")> _
       <System.ComponentModel.Browsable(True)> _
       <System.ComponentModel.Description("Gets or Sets whether this is the default language in the Software.")> _
       <System.ComponentModel.Category("Default")> _
       Public Property IsDefault() As Boolean
        Get
            Return m_IsDefault
        End Get
        Set(ByVal Value As Boolean)
            m_IsDefault = Value
        End Set
    End Property

    Protected Overrides ReadOnly Property BaseQueryBuilder() As QueryBuilder
        Get
            ' Built lazily on first access. Nothing locks this check, so two threads arriving
            ' together could each build a builder, and the last one assigned is kept.
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If
            Return m_QueryBuilder
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates a Private Query Builder definition for this type.
    ''' </summary>
    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        ' Wrapping the base class builder keeps its inherited definition before the
        ' language-specific table and columns are added.
        Dim ret As QueryBuilder = New QueryBuilder(MyBase.BaseQueryBuilder)

        With ret
            .Table = "Recipe.Languages"
            .Schema.Rows.Add("LanguageId", "ID", CType(39, ColumnFlags))
            .Schema.Rows.Add("LanguageName", "Name")
            .Schema.Rows.Add("LanguageDescription", "Description")

            BindAttributes(ret)
        End With

        Return ret
    End Function

#End Region

End Class

' Maps a utensil record in the Recipe.Utensils table using the same pattern as
' RecipeSystemSetting: a shared query builder created on first use, and constructors that start
' empty, take a name, load by ID or fill from a row. Because the Obsolete attribute is flagged as
' an error, any reference to this class fails to compile.
Imports System
Imports System.Data
Imports TorreTo.Data

<Obsolete("No longer used", True)> Public Class Utensil
    Inherits SystemObject


#Region "Local fields"

    ''' <summary>
    ''' Built lazily by BaseQueryBuilder and reused by every instance.
    ''' </summary>
    Private Shared m_QueryBuilder As QueryBuilder = Nothing

#End Region


#Region "Constructor(s)"

    Public Sub New()
    End Sub

    Public Sub New(ByVal UtensilName As String)
        MyBase.New(UtensilName)
    End Sub

    Public Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
        Load(False)
    End Sub

    Public Sub New(ByVal row As DataRow)
        Fill(row)
    End Sub

#End Region


#Region "Data binding"


    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As QueryBuilder
        Dim builder As New QueryBuilder(MyBase.BaseQueryBuilder)

        With builder
            .Table = "Recipe.Utensils"
            'Create a schema 
            .Schema.Rows.Add("UtensilId", "ID", CType(39, ColumnFlags))
            .Schema.Rows.Add("UtensilName", "Name")
            .Schema.Rows.Add("UtensilDescription", "Description")
        End With

        BindAttributes(builder)
        Return builder
    End Function

#End Region

End Class

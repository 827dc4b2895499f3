Imports TorreTo.Base
Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions
Imports System.ComponentModel

#Region " SystemObject "
''' <summary>
''' An object that is specific to a system. SystemObject extends NamedTimestampedObject by adding the SystemID property.
''' </summary>
Public Class SystemObject
    Inherits NamedTimestampedObject

#Region " Member Variables "
    Private m_SystemId As Guid = Guid.Empty
    Private m_System As RecipeSystem = Nothing
    Private Shared m_QueryBuilder As TorreTo.Data.QueryBuilder = Nothing
#End Region

#Region " Frequently-used Properties "
    ''' <summary>
    ''' System that adopted this concept
    ''' </summary>
    <Category("Default"), _
     Browsable(True), _
     Description("ID of the concept"), _
     DataFieldBinding("SystemId"), _
     DataObjectListParentId()> _
    Public Property SystemID() As Guid
        Get
            Return m_SystemId
        End Get
        Set(ByVal Value As Guid)
            m_SystemId = Value
            ' Clears the cached system so the next read of System loads the one matching the new
            ' ID.
            m_System = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Sets or retrieves a recipe system object
    ''' </summary>
    Public Property System() As RecipeSystem
        Get
            ' New objects return the cached value, possibly Nothing, without touching the
            ' datasource. Saved objects load the RecipeSystem for m_SystemId on first read and
            ' keep it.
            If Not (m_System Is Nothing) OrElse IsNew Then
                Return m_System
            Else
                m_System = New RecipeSystem(m_SystemId)

                Return m_System
            End If
        End Get
        Set(ByVal value As RecipeSystem)
            m_System = value
            If Not value Is Nothing Then
                ' Keeps SystemID in step with the assigned system. Assigning Nothing resets it to
                ' Guid.Empty.
                m_SystemId = value.ID
            Else
                m_SystemId = Guid.Empty
            End If
        End Set
    End Property

#End Region

#Region " Public Methods "

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor. Creates a new, empty object.
    ''' </summary>
    ''' <param name="ObjectName">Name of the object</param>
    Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub


    ''' <summary>
    ''' Constructor. Loads an object from the datasource based on a supplied 
    ''' unique ID.
    ''' </summary>
    ''' <param name="ObjectID">Unique ID of the object to be loaded from
    ''' the datasource.</param>
    Sub New(ByVal ObjectID As Guid)
        MyBase.New(ObjectID)
    End Sub

    ''' <summary>
    ''' Copies a source object's member variables/properties to this object.
    ''' </summary>
    Overloads Sub Copy(ByVal SourceObject As SystemObject, Optional ByVal CopyAll As Boolean = True)
        MyBase.Copy(SourceObject, CopyAll)

        ' Reading System can load the RecipeSystem for a saved object. SystemID is taken from the
        ' source only when that returns Nothing, so a target that already has a system keeps it.
        If Not (SourceObject Is Nothing) AndAlso (System Is Nothing) Then
            SystemID = SourceObject.SystemID
        End If
    End Sub

#End Region

#Region " NamedTimestampedObject Overrides "

    ''' <summary>
    ''' The BaseQueryBuilder is used to form all data manipulation queries for the class. It is also used when loading/saving object lists containing objects of this type.
    ''' </summary>
    ''' <remarks>
    ''' <para>You will not need to set the BaseQueryBuilder from you user code.  This
    ''' is done for you the first time the query builder is requested.</para>
    ''' </remarks>
    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            ' Cached once per process for all SystemObject instances.
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As TorreTo.Data.QueryBuilder
        'Start with the query builder from the base class
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        ' No columns are added here. SystemID is mapped through its DataFieldBinding attribute
        ' instead.
        With qb

        End With

        Return qb
    End Function

    ''' <summary>
    ''' This method deletes the object from the datasource.
    ''' </summary>
    Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean
        ' Same IsNew guard as the base class: returns False without a datasource call.
        If IsNew Then
            Return False
        End If

        Return MyBase.Delete(DeleteAll)

    End Function

    ''' <summary>
    ''' Creates a string containing the values of the object's member variables.
    ''' </summary>
    ''' <param name="Indent">The number of positions to indent the display of the member variable values.</param>
    ''' <returns>A string containing the values of the object's member variables.</returns>
    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sb As New Global.System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            szIndent = szIndent.PadLeft(Indent)
        End If

        sb.Append(MyBase.DumpObject(Indent))
        sb.AppendLine(szIndent & "SystemID: " & SystemID.ToString)

        Return sb.ToString
    End Function

#End Region

End Class
#End Region

Imports System.ComponentModel

Imports TorreTo.Base
Imports TorreTo.Data
Imports TorreTo.Data.DataDefinitions
Imports TorreTo.Data.Authentication

#Region " Timestamp "
''' <summary>
''' Plain holder for who created and last modified an object, and when. Date.MinValue in CreatedDate
''' marks an object that has never been saved, and NamedTimestampedObject.Save relies on that.
''' </summary>
Public Class Timestamp
#Region " Member Variables "
    Private m_CreatedBy As String
    Private m_CreatedDate As Date
    Private m_ModifiedBy As String
    Private m_ModifiedDate As Date
#End Region

#Region " Properties "

    Public Property CreatedBy() As String
        Get
            Return m_CreatedBy
        End Get
        Set(ByVal Value As String)
            m_CreatedBy = Value
        End Set
    End Property

    Public Property CreatedDate() As Date
        Get
            Return m_CreatedDate
        End Get
        Set(ByVal Value As Date)
            m_CreatedDate = Value
        End Set
    End Property

    Public Property ModifiedBy() As String
        Get
            Return m_ModifiedBy
        End Get
        Set(ByVal Value As String)
            m_ModifiedBy = Value
        End Set
    End Property

    Public Property ModifiedDate() As Date
        Get
            Return m_ModifiedDate
        End Get
        Set(ByVal Value As Date)
            m_ModifiedDate = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Default constructor; sets member variables to their default vaules.
    ''' </summary>
    Sub New()
        m_CreatedBy = String.Empty
        ' MinValue is used rather than Now so Save can tell that no creation time has been
        ' recorded yet.
        m_CreatedDate = Date.MinValue
        m_ModifiedBy = String.Empty
        m_ModifiedDate = Date.MinValue
    End Sub

    Sub New(ByVal ObjectCreatedBy As String, ByVal ObjectCreatedDate As Date, _
            ByVal ObjectModifiedBy As String, ByVal ObjectModifiedDate As Date)
        m_CreatedBy = String.Empty
        m_CreatedDate = Date.MinValue
        m_ModifiedBy = String.Empty
        m_ModifiedDate = Date.MinValue


        m_CreatedBy = ObjectCreatedBy
        m_CreatedDate = ObjectCreatedDate
        m_ModifiedBy = ObjectModifiedBy
        m_ModifiedDate = ObjectModifiedDate
    End Sub

    ''' <summary>
    ''' Creates a string containing the values of the object's member variables.
    ''' </summary>
    ''' <param name="Indent">The number of positions to indent the display of the member variable values.</param>
    ''' <returns>A string containing the values of the object's member variables.</returns>
    Public Function DumpObject(Optional ByVal Indent As Integer = 0) As String
        Dim sb As New System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            szIndent = szIndent.PadLeft(Indent)
        End If

        sb.AppendLine(szIndent & "Created by: " & CreatedBy)
        sb.AppendLine(szIndent & "Created: " & CreatedDate.ToString)
        sb.AppendLine(szIndent & "Modified by: " & ModifiedBy)
        sb.AppendLine(szIndent & "Modified: " & ModifiedDate.ToString)

        Return sb.ToString
    End Function

#End Region
End Class
#End Region

#Region " NamedTimestampedObject "
''' <summary>
''' The NamedTimeStampedObject class is used as a base class for UniqueObjects that contain a user-defined unique name and timestamps.
''' </summary>
''' <remarks>
''' <para>When working with a GUI that displays objects that are derived from this 
''' class, display the ObjectName, Description, and Disabled properties.</para>
''' </remarks>
Public Class NamedTimestampedObject
    Inherits NamedObject

#Region " Member Variables "

    ''' <summary>
    ''' Each instance starts with its own empty Timestamp. The Timestamp constructor below replaces
    ''' it with the caller's instance.
    ''' </summary>
    Protected m_Timestamp As New Timestamp

    ''' <summary>
    ''' value of property Disabled
    ''' </summary>
    Private m_Disabled As Boolean = False


    ''' <summary>
    ''' value of property Description
    ''' </summary>
    Private m_Description As String = String.Empty

    ''' <summary>
    ''' Shared by all instances of this exact class and built once, on first request. Each derived
    ''' class declares its own private shared builder, so their schemas stay separate.
    ''' </summary>
    Private Shared m_QueryBuilder As TorreTo.Data.QueryBuilder = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns a reference to the Timestamp object that contains the date and user information about when an object was created or modified.
    ''' </summary>
    ''' <returns>A reference to the Timestamp object for this object.</returns>
    ReadOnly Property Timestamp() As Timestamp
        Get
            Return m_Timestamp
        End Get
    End Property


    ''' <summary>
    ''' Gets or sets the value of the Timestamp.ModifiedDate property.
    ''' </summary>
    Property ModifiedDate() As Date
        Get
            Return m_Timestamp.ModifiedDate
        End Get
        Set(ByVal value As Date)
            m_Timestamp.ModifiedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value of the Timestamp.ModifiedBy property.
    ''' </summary>
    Property ModifiedBy() As String
        Get
            Return m_Timestamp.ModifiedBy
        End Get
        Set(ByVal value As String)
            m_Timestamp.ModifiedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value of the Timestamp.CreatedDate property.
    ''' </summary>
    Property CreatedDate() As Date
        Get
            Return m_Timestamp.CreatedDate
        End Get
        Set(ByVal value As Date)
            m_Timestamp.CreatedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value of the Timestamp.CreatedBy property.
    ''' </summary>
    Property CreatedBy() As String
        Get
            Return m_Timestamp.CreatedBy
        End Get
        Set(ByVal value As String)
            m_Timestamp.CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the UniqueID of the user currently logged on to the system.
    ''' </summary>
    ''' <returns>UniqueID of the user currently logged on to the system.</returns>
    ReadOnly Property CurrentUserID() As Guid
        Get
            Return Security.CurrentUser.ID
        End Get
    End Property

    ''' <summary>
    ''' Returns the ObjectName of the user currently logged on to the system.
    ''' </summary>
    ''' <returns>The ObjectName of the user currently logged on to the system.</returns>
    ReadOnly Property CurrentUserName() As String
        Get
            Return Security.CurrentUser.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the current System time.
    ''' </summary>
    ''' <returns>The current System time.</returns>
    ReadOnly Property CurrentTime() As DateTime
        Get
            ' This is local time, not UTC. The schema pairs this property with the ModifiedDate
            ' column for updates.
            Return DateTime.Now
        End Get
    End Property
#End Region

#Region " Frequently-used Properties "

    ''' <summary>
    ''' Flag that indicates whether the object is active in the system.
    ''' </summary>
    ''' <value>True if the object is disabled, False otherwise.</value>
    ''' <returns>True if the object is disabled, False otherwise.</returns>
    <Category("Default"), _
     Browsable(True), _
     Description("Flag that indicates that the object has been disabled and should not be used")> _
    Property Disabled() As Boolean
        Get
            Return m_Disabled
        End Get
        Set(ByVal Value As Boolean)
            m_Disabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Description of the concept.
    ''' </summary>
    <Category("Default"), _
     Browsable(True), _
     Description("Description")> _
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Constructor. Creates a new, empty object.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructor. Loads an object from the datasource based on a supplied unique ID.
    ''' </summary>
    ''' <param name="objectID">The unique ID for the object.</param>
    Public Sub New(ByVal objectID As Guid)
        MyBase.New(objectID)
        ' Load runs inside the constructor, so the object is read from the datasource before any
        ' derived constructor body continues.
        Load(False)
    End Sub

    ''' <summary>
    ''' Constructor. Creates a new object with a specified ObjectName.
    ''' </summary>
    ''' <param name="ObjectName">The ObjectName for the object.</param>
    Public Sub New(ByVal ObjectName As String)
        MyBase.New(ObjectName)
    End Sub

    ''' <summary>
    ''' Constructor. Creates a new NamedTimestampedObject and sets ObjectCreatedBy, 
    ''' CreatedDate, ModifiedBy, and ModifiedDate based on the values passed as parameters.
    ''' </summary>
    Public Sub New(ByVal ObjectCreatedBy As String, ByVal ObjectCreatedDate As Date, _
            ByVal ObjectModifiedBy As String, ByVal ObjectModifiedDate As Date)
        MyBase.New()

        ' Replaces the Timestamp created by the field initializer.
        m_Timestamp = New Timestamp(ObjectCreatedBy, ObjectCreatedDate, ObjectModifiedBy, ObjectModifiedDate)
    End Sub

    ''' <summary>
    ''' Constructor. Creates a new NamedTimestampedObject and sets Timestamp based on the value passed into the contructor.
    ''' </summary>
    Public Sub New(ByVal ObjectTimestamp As Timestamp)
        MyBase.New()
        ' The given instance is kept by reference, so later changes through either holder show in
        ' both.
        m_Timestamp = ObjectTimestamp
    End Sub

#End Region

#Region " NamedTimestampedObject Public Methods "
    ''' <summary>
    ''' Copies a source object's member variables/properties to this object.
    ''' </summary>
    Overloads Sub Copy(ByVal SourceObject As NamedTimestampedObject, Optional ByVal CopyAll As Boolean = True)
        ' Only Disabled and Description are added here. The Timestamp is not copied, so the target
        ' keeps its own creation and modification trail.
        MyBase.Copy(SourceObject, CopyAll, False)

        If Not SourceObject Is Nothing Then
            Disabled = SourceObject.Disabled
            Description = SourceObject.Description
        End If

    End Sub
#End Region

#Region " UniqueObject Overrides "

    ''' <summary>
    ''' The BaseQueryBuilder is used to form all data manipulation queries for the class. It is also used when loading/saving object lists containing objects of this type.
    ''' </summary>
    ''' <remarks>
    ''' <para>You will not need to set the BaseQueryBuilder from you user code.  This
    ''' is done for you the first time the query builder is requested.</para>
    ''' </remarks>
    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            ' Built lazily, and the result is cached for the life of the process.
            If m_QueryBuilder Is Nothing Then
                m_QueryBuilder = CreatePrivateQueryBuilder()
            End If

            Return m_QueryBuilder
        End Get
    End Property

    ''' <summary>
    ''' Starts from a builder constructed from the base class builder, then adds the disabled and
    ''' timestamp columns and the user joins.
    ''' </summary>
    Private Function CreatePrivateQueryBuilder() As TorreTo.Data.QueryBuilder
        'Start with the query builder from the base class
        Dim qb As New QueryBuilder(MyBase.BaseQueryBuilder)

        'add impleemented interface fields here
        With qb

            .TableAlias = "t"

            .Schema.Rows.Add("Disabled", "Disabled")
            .Schema.Rows.Add("CreatedDate", "CreatedDate", ColumnFlags.LoadQuery + ColumnFlags.Searchable)
            ' CreatedBy is registered three ways: the user ID written on insert, the user name
            ' read back through join c, and the raw column for searches.
            .Schema.Rows.Add("CreatedBy", "CurrentUserID", ColumnFlags.ForceInsert)
            ' The LEFT OUTER JOIN keeps rows whose account no longer exists, and IsNull then shows
            ' 'deleted user' instead of NULL. Alias c must match the join added below.
            .Schema.Rows.Add("IsNull(c.UserName, 'deleted user') AS 'CreatedBy'", "CreatedBy", ColumnFlags.LoadQuery)
            .Schema.Rows.Add("CreatedBy", "CreatedBy", ColumnFlags.Searchable) '<-- used to find created by (in IN clause), only works on admin blades

            .Schema.Rows.Add("ModifiedDate", "ModifiedDate", ColumnFlags.LoadQuery + ColumnFlags.Searchable)
            .Schema.Rows.Add("ModifiedDate", "CurrentTime", ColumnFlags.ForceUpdate)
            ' ModifiedBy receives the current user ID on both insert and update, while CreatedBy
            ' is set only on insert.
            .Schema.Rows.Add("ModifiedBy", "CurrentUserID", ColumnFlags.ForceInsert + ColumnFlags.ForceUpdate)
            ' Same fallback as CreatedBy, through join m.
            .Schema.Rows.Add("IsNull(m.UserName, 'deleted user') AS 'ModifiedBy'", "ModifiedBy", ColumnFlags.LoadQuery)
            .Schema.Rows.Add("ModifiedBy", "ModifiedBy", ColumnFlags.Searchable) '<-- used to find modified by (in IN clause), only works on admin blades

            ' Appends to the inherited SelectJoin so joins from the base builder are kept. The
            ' aliases c and m must not be reused by any other join.
            Dim sb As New System.Text.StringBuilder(.SelectJoin)
            With sb
                .Append(" LEFT OUTER JOIN [Security.Users.Accounts] c ON c.UserId = " & qb.GetAliasedColumn("CreatedBy"))
                .Append(" LEFT OUTER JOIN [Security.Users.Accounts] m ON m.UserId = " & qb.GetAliasedColumn("ModifiedBy"))
            End With
            .SelectJoin = sb.ToString
        End With

        Return qb
    End Function

    ''' <summary>
    ''' Used to save new or existing objects to the datasource
    ''' </summary>
    ''' <returns>True if the save was successful</returns>
    Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean
        'declare the return value
        Dim bSuccess As Boolean = False

        'save the concept by calling the base class
        bSuccess = MyBase.Save(SaveAll)

        'if the save succeeded, then set added/modified dates/user names
        If bSuccess Then
            ' This block runs only after the base save reports success, so a failed save leaves
            ' the timestamp untouched. One clock reading means a first save gives equal created
            ' and modified times.
            Dim dDateTimeNow As Date = Date.Now

            'set the added information if needed
            If CreatedDate = Date.MinValue Then
                CreatedDate = dDateTimeNow
                ' In memory these hold the user name, matching what the load query reads through
                ' the joins, while the columns store the user ID.
                CreatedBy = CurrentUserName
            End If

            'set the modified information
            ModifiedDate = dDateTimeNow
            ModifiedBy = CurrentUserName

        End If

        'return the success value
        Return bSuccess
    End Function

    ''' <summary>
    ''' This method deletes the object from the datasource.
    ''' </summary>
    Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean

        ' Objects flagged IsNew return False without calling the base delete.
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
        Dim sb As New System.Text.StringBuilder
        Dim szIndent As String = String.Empty

        If Indent > 0 Then
            szIndent = szIndent.PadLeft(Indent)
        End If

        ' The dump order is base fields, Description, Disabled, then the timestamp block at the
        ' same indent.
        sb.Append(MyBase.DumpObject(Indent))
        sb.AppendLine(szIndent & "Description: " & Description)
        sb.AppendLine(szIndent & "Disabled: " & Disabled.ToString)
        sb.Append(Timestamp.DumpObject(Indent))

        Return sb.ToString
    End Function
#End Region

End Class
#End Region

#Region " NamedTimestampedObjectList "
''' <summary>
''' This class is used as the base class for many recipe compound objects. It extends the base ObjectList class to add methods specific to NamedTimestampedObject and its descendants.
''' </summary>
Public Class NamedTimestampedObjectList(Of T As NamedTimestampedObject)
    Inherits NamedObjectList(Of T)

#Region " Public Methods "

    ''' <summary>
    ''' Returns a list containing only active objects from this list.
    ''' </summary>
    ''' <returns>A list containing only active objects from this list.</returns>
    Public Function GetActive() As NamedTimestampedObjectList(Of T)
        Dim oList As New NamedTimestampedObjectList(Of T)
        For Each oObj As NamedTimestampedObject In Me
            ' Builds a new list and leaves this list unchanged.
            If oObj.Disabled = False Then
                oList.Add(oObj)
            End If
        Next

        Return oList
    End Function

    ''' <summary>
    ''' Returns a list containing only disabled objects from this list.
    ''' </summary>
    ''' <returns>A list containing only disabled objects from this list.</returns>
    Public Function GetDisabled() As NamedTimestampedObjectList(Of T)
        Dim oList As New NamedTimestampedObjectList(Of T)
        For Each oObj As NamedTimestampedObject In Me
            If oObj.Disabled Then
                oList.Add(oObj)
            End If
        Next

        Return oList
    End Function

    ''' <summary>
    ''' Returns a list containing objects modified after the specified date.
    ''' </summary>
    ''' <param name="TargetDate">The date you wish to check against.</param>
    ''' <returns>A list containing objects modified after the specified date.</returns>
    Public Function GetModifiedSince(ByVal TargetDate As Date) As NamedTimestampedObjectList(Of T)
        Dim oList As New NamedTimestampedObjectList(Of T)
        For Each oObj As NamedTimestampedObject In Me
            ' The comparison is inclusive, so an object modified exactly at TargetDate is
            ' included. Never-saved objects keep MinValue and are skipped unless TargetDate is
            ' MinValue.
            If (oObj.ModifiedDate >= TargetDate) Then
                oList.Add(oObj)
            End If
        Next

        Return oList
    End Function

#End Region

End Class
#End Region

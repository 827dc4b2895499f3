Imports TorreTo.Data
Imports TorreTo.Data.Authentication

''' <summary>
''' Defines a unique timestamped object
''' </summary>
Public Class UniqueTimestampedObject
    Inherits TorreTo.Data.UniqueObject

    ' The Timestammped
    Protected m_Timestamp As New Timestamp

    ' This is here to keep the ModifiedBy column from being hidden
    Private Shared m_QueryBuilder As TorreTo.Data.QueryBuilder = Nothing

#Region " properties "

#Region " timestamp object properties "

    Public ReadOnly Property Timestamp() As CyvoFen.Recipe.DataObjects.Timestamp
        Get
            Return Me.m_Timestamp
        End Get
    End Property

    ''' <summary>
    ''' The last date the record was modified.
    ''' </summary>
    ''' <value>The date.</value>
    ''' <remarks>
    ''' 
    ''' <para>The <b>ModifiedDate</b> is the date
    ''' modifications are last saved to this record.
    ''' This value is automatically set on an <see cref="Save"
    ''' /> call to this record.</para>
    ''' 
    ''' </remarks>
    Public Property ModifiedDate() As Date
        Get
            ' Same accessor as in TimestampedObject. This class has no IsNew override, so Delete
            ' uses the base IsNew while Save decides on CreatedDate.
            Return DirectCast(Me.m_Timestamp, Timestamp).ModifiedDate
        End Get
        Set(ByVal Value As Date)
            DirectCast(Me.m_Timestamp, Timestamp).ModifiedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The user that last modified the record.
    ''' </summary>
    ''' <value>The user name.</value>
    ''' <remarks>
    ''' 
    ''' <para>The <b>ModifiedBy</b> is the user that last
    ''' modifications are last saved to this record.
    ''' The current user is automatically set on a 
    ''' <see cref="Save"/> call to this record.</para>
    ''' 
    ''' </remarks>
    Public Property ModifiedBy() As String
        Get
            Return DirectCast(Me.m_Timestamp, Timestamp).ModifiedBy
        End Get
        Set(ByVal Value As String)
            DirectCast(Me.m_Timestamp, Timestamp).ModifiedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' the date this record was created.
    ''' </summary>
    ''' <value>The date.</value>
    ''' <remarks>
    ''' 
    ''' <para>The <b>CreatedDate</b> is the date a record
    ''' was created, insterted into the database. This 
    ''' value is automatically set on an <see 
    ''' cref="Save"/> call to this
    ''' record.</para>
    ''' 
    ''' </remarks>
    Public Property CreatedDate() As Date
        Get
            Return DirectCast(Me.m_Timestamp, Timestamp).CreatedDate
        End Get
        Set(ByVal Value As Date)
            DirectCast(Me.m_Timestamp, Timestamp).CreatedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The user that created this record.
    ''' </summary>
    ''' <value>The user name.</value>
    ''' <remarks>
    ''' 
    ''' <para>The <b>CreatedBy</b> is the user that created
    ''' this record. The current user is automatically set 
    ''' on an initial <see cref="Save"/> call to this 
    ''' record.</para>
    ''' 
    ''' </remarks>
    Public Property CreatedBy() As String
        Get
            Return DirectCast(Me.m_Timestamp, Timestamp).CreatedBy
        End Get
        Set(ByVal Value As String)
            DirectCast(Me.m_Timestamp, Timestamp).CreatedBy = Value
        End Set
    End Property

#End Region

#Region " timestamp class properties "

    ''' <summary>
    ''' The ID of the Current User
    ''' </summary>
    ''' <value>A Globally Unique Identifier (Guid).</value>
    Public ReadOnly Property CurrentUserID() As Guid
        Get
            ' The schema rows below refer to this property by the name "CurrentUserID", so
            ' renaming it breaks them. Throws if the current user is Nothing or is not a
            ' UniqueObject.
            Return DirectCast(TorreTo.Data.Authentication.Security.CurrentUser, TorreTo.Data.UniqueObject).ID
        End Get
    End Property

    ''' <summary>
    ''' The Current User Name
    ''' </summary>
    ''' <value>The user name.</value>
    ''' <remarks>
    ''' This name, along with the <see cref="Timestamp"/> class
    ''' is used automatically set the modified person on a 
    ''' <see cref="Save"/> call to this record.</para>
    ''' 
    ''' </remarks>
    Public ReadOnly Property CurrentUserName() As String
        Get
            ' After a save, CreatedBy and ModifiedBy in memory hold this name, while the schema
            ' rows write the user ID.
            Return DirectCast(TorreTo.Data.Authentication.Security.CurrentUser, TorreTo.Data.NamedObject).Name
        End Get
    End Property

    ''' <summary>
    ''' The date and time now.
    ''' </summary>
    ''' <value>The date.</value>
    ''' <remarks>
    ''' 
    ''' <para>Combined with the <see cref="Timestamp"/> class
    ''' this is used automatically set the <see 
    ''' cref="Records">modified
    ''' date</see> on a <see cref="Save"/> call
    ''' to this record.</para>
    ''' 
    ''' </remarks>
    Public ReadOnly Property CurrentTime() As DateTime
        Get
            ' Local time. The schema rows refer to this property by name as the updated value of
            ' ModifiedDate.
            Return System.DateTime.Now()
        End Get
    End Property

#End Region

#End Region

#Region " constructors "

    Public Sub New()
        MyBase.New()

        ' Nothing else is neccessary
    End Sub


    Public Sub New(ByVal objectID As Guid)
        ' The record is loaded while it is constructed, so an error from Load comes out of New.
        MyBase.New(objectID)

        ' Load the object
        Me.Load(False)
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="UniqueTimestampedObject"/> instance.
    ''' </summary>
    Public Sub New( _
      ByVal ObjectCreatedBy As String, _
      ByVal ObjectCreatedDate As System.DateTime, _
      ByVal ObjectModifiedBy As String, _
      ByVal ObjectModifiedDate As System.DateTime)

        MyBase.New()

        ' Unlike New(objectID), no Load runs here; the timestamp values come from the caller.
        Me.m_Timestamp = New CyvoFen.Recipe.DataObjects.Timestamp( _
          ObjectCreatedBy, ObjectCreatedDate, ObjectModifiedBy, ObjectModifiedDate)
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="UniqueTimestampedObject"/> instance with the specified <see cref="Timestamp"/>.
    ''' </summary>
    Public Sub New(ByVal ObjectTimestamp As CyvoFen.Recipe.DataObjects.Timestamp)
        MyBase.New()

        ' The passed Timestamp is kept as the record's timestamp, and its CreatedDate decides
        ' whether Save fills in the creator fields.
        Me.m_Timestamp = ObjectTimestamp
    End Sub

#End Region

#Region " querying "

    Protected Overrides ReadOnly Property BaseQueryBuilder() As TorreTo.Data.QueryBuilder
        Get
            ' Built on first use, then shared by every instance and derived type. This cache is
            ' separate from the one in TimestampedObject.
            If m_QueryBuilder Is Nothing Then m_QueryBuilder = CreatePrivateQueryBuilder()
            Return m_QueryBuilder
        End Get
    End Property

    Private Function CreatePrivateQueryBuilder() As TorreTo.Data.QueryBuilder

        ' Starts from the UniqueObject builder. The joins below are appended to its SelectJoin and
        ' do not replace it.
        Dim qb As New TorreTo.Data.QueryBuilder(MyBase.BaseQueryBuilder)

        With qb

            ' We have to prefix the table alias for the created and modified dates
            ' or they collide with the Members table columns. Normally, we could assume
            ' that the user data for both fields would be pulled when the value of the
            ' CreatedDate but only baresly so, as the first save (CreatedDate) governs 
            ' all subsequent modifications (the dates can be different).
            .TableAlias = "t"

            ' Each column is listed several times with different flags. View rows show the joined
            ' user name, insert and update rows write CurrentUserID or CurrentTime, and searchable
            ' rows filter on the stored column.
            .Schema.Rows.Add("CreatedDate", "CreatedDate", TorreTo.Data.ColumnFlags.IsView Or TorreTo.Data.ColumnFlags.IsSearchable)
            ' Insert only, so later updates never change the creator.
            .Schema.Rows.Add("CreatedBy", "CurrentUserID", TorreTo.Data.ColumnFlags.IsInsertable)
            ' The alias c must match the first join below. 'deleted user' shows when no account
            ' row matches the stored value.
            .Schema.Rows.Add("IsNull(c.UserName, 'deleted user') AS 'CreatedBy'", "CreatedBy", TorreTo.Data.ColumnFlags.IsView)
            .Schema.Rows.Add("CreatedBy", "CreatedBy", TorreTo.Data.ColumnFlags.IsSearchable)

            .Schema.Rows.Add("ModifiedDate", "ModifiedDate", TorreTo.Data.ColumnFlags.IsView Or TorreTo.Data.ColumnFlags.IsSearchable)
            ' Update only. No row here inserts ModifiedDate or CreatedDate.
            .Schema.Rows.Add("ModifiedDate", "CurrentTime", TorreTo.Data.ColumnFlags.IsUpdateable)
            .Schema.Rows.Add("ModifiedBy", "CurrentUserID", TorreTo.Data.ColumnFlags.IsInsertable Or TorreTo.Data.ColumnFlags.IsUpdateable)
            ' The alias m must match the second join below.
            .Schema.Rows.Add("IsNull(m.UserName, 'deleted user') AS 'ModifiedBy'", "ModifiedBy", TorreTo.Data.ColumnFlags.IsView)
            .Schema.Rows.Add("ModifiedBy", "ModifiedBy", TorreTo.Data.ColumnFlags.IsSearchable)

            Dim sj As New System.Text.StringBuilder(.SelectJoin)
            With sj
                ' Left outer joins keep records whose user account no longer exists. Creator and
                ' modifier are joined separately because they can differ. The leading space is
                ' needed because the text is appended.
                .Append(" LEFT OUTER JOIN [Security.Users.Accounts] c ON c.UserId = ")
                .Append(qb.GetAliasedColumn("CreatedBy"))
                .Append(" LEFT OUTER JOIN [Security.Users.Accounts] m ON m.UserId = ")
                .Append(qb.GetAliasedColumn("ModifiedBy"))
            End With
            .SelectJoin = sj.ToString()

        End With

        Return qb

    End Function

#End Region

#Region " data management "

    ''' <summary>
    ''' Timestamps change in memory only after the base save succeeds; a failed save leaves them as
    ''' they were. A first save gives CreatedDate and ModifiedDate the same dt.
    ''' </summary>
    Public Overrides Function Save(Optional ByVal SaveAll As Boolean = True) As Boolean

        ' default the return value to false
        Dim RetVal As Boolean = False

        ' Save this object data
        RetVal = MyBase.Save(SaveAll)

        ' If the save worked then
        If RetVal = True Then

            ' Get the Current Time
            Dim dt As DateTime = Me.CurrentTime

            ' Set the CreatedDate only on an Insert
            If Me.CreatedDate = Date.MinValue Then
                ' Keyed on CreatedDate rather than IsNew, so any record whose CreatedDate is still
                ' Date.MinValue gets creator fields on its next successful save.
                Me.CreatedDate = dt
                Me.CreatedBy = Me.CurrentUserName
            End If

            ' Update the modified data
            Me.ModifiedDate = dt
            Me.ModifiedBy = Me.CurrentUserName

        End If

        Return RetVal

    End Function

    Public Overrides Function Delete(Optional ByVal DeleteAll As Boolean = True) As Boolean

        ' Here IsNew comes from the base class, not from CreatedDate.
        If Me.IsNew = True Then
            Return False
        Else
            Return MyBase.Delete(DeleteAll)
        End If

    End Function

#End Region

#Region " debugging "

    Public Overrides Function DumpObject(Optional ByVal Indent As Integer = 0) As String

        Dim s As New System.Text.StringBuilder
        Dim i As String = String.Empty
        If Indent > 0 Then i = i.PadLeft(Indent)

        ' The base dump comes first, then the timestamp dump at the same indent.
        s.Append(MyBase.DumpObject(Indent))
        s.Append(Me.Timestamp.DumpObject(Indent))

        Return s.ToString()

    End Function

#End Region

End Class

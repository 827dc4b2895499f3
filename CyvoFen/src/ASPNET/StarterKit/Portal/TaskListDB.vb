Imports System.Data.SqlClient

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' Stateless data-access class. Each method builds its own command on the connection from
    ''' [Global].NSPortalDatabase.Connection and disposes only the command and adapter. It never
    ''' closes or disposes that shared connection.
    ''' </summary>
    Public Class TaskListDB

        ''' <summary>
        ''' The GetTaskLists method returns a DataTable containing the list of tasks
        ''' for a given module.  It calls the Portal_GetTaskList stored procedure
        ''' </summary>
        Public Function GetTaskLists(ByVal moduleId As Integer) As DataTable

            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create instance of Command object passing stored procedure name 
            Dim myCommand As New SqlCommand("Portal_GetTaskList", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC 
            Dim parameterModuleId As New SqlParameter("@ModuleID", SqlDbType.Int, 4)
            parameterModuleId.Value = moduleId
            myCommand.Parameters.Add(parameterModuleId)

            'Execute the command and return table

            Dim table As New DataTable

            Dim adapter As New SqlDataAdapter(myCommand)

            ' Fill opens the connection if it is closed and then restores its earlier state, so
            ' this works whether or not the shared connection is open. A module with no tasks
            ' gives an empty table, not Nothing.
            adapter.Fill(table)

            ' Only the command and adapter are released here; the shared connection is left as it
            ' was.
            myCommand.Dispose()
            myCommand = Nothing

            adapter.Dispose()
            adapter = Nothing

            Return table

        End Function

        ''' <summary>
        ''' The GetTaskDetails method returns a DataTable containing the details of a task.
        ''' It calls the Portal_GetTaskDetails stored procedure
        ''' </summary>
        Public Function GetTaskDetails(ByVal ItemID As Integer) As DataTable

            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create instance of Command object passing stored procedure name 
            Dim myCommand As New SqlCommand("Portal_GetTaskDetails", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC 
            Dim parameterItemId As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            parameterItemId.Value = ItemID
            myCommand.Parameters.Add(parameterItemId)

            'Execute the Command and Return table 

            Dim table As New DataTable

            Dim adapter As New SqlDataAdapter(myCommand)

            adapter.Fill(table)

            myCommand.Dispose()
            myCommand = Nothing

            adapter.Dispose()
            adapter = Nothing

            Return table

        End Function

        ''' <summary>
        ''' Returns the stored password data for one name. Name is sent as NVarChar(50), so a longer
        ''' value is cut to 50 characters before it reaches the procedure.
        ''' </summary>
        Public Function GetUserPasswordData(ByVal Name As String) As DataSet

            'Create a SqlDataAdapater to wrap the proc
            Dim sqlCommand As SqlDataAdapter
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlDataAdapter("Portal_GetUserPasswordData", myConnection)
            sqlCommand.SelectCommand.CommandType = CommandType.StoredProcedure

            Dim parameterName As New SqlParameter("@Name", SqlDbType.NVarChar, 50)
            parameterName.Value = Name
            sqlCommand.SelectCommand.Parameters.Add(parameterName)

            Dim dataSet As New DataSet

            ' Each result set the procedure returns becomes one table in the DataSet, named Table,
            ' Table1 and so on.
            sqlCommand.Fill(dataSet)

            sqlCommand.Dispose()
            sqlCommand = Nothing

            Return dataSet

        End Function

        ''' <summary>
        ''' Returns one user's stored data for one password category. Both ids are sent as Int with
        ''' no size, since Int is fixed length.
        ''' </summary>
        Public Function GetUserPasswordDataByUserID(ByVal UserID As Integer, ByVal PasswordCatID As Integer) As DataSet
            'Create a SqlDataAdapater to wrap the proc
            Dim sqlCommand As SqlDataAdapter
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlDataAdapter("Portal_GetUserPasswordDataByUserID", myConnection)
            sqlCommand.SelectCommand.CommandType = CommandType.StoredProcedure
            Dim parameterUserID As New SqlParameter("@UserID", SqlDbType.Int)
            parameterUserID.Value = UserID
            sqlCommand.SelectCommand.Parameters.Add(parameterUserID)
            Dim parameterPasswordCatID As New SqlParameter("@PasswordCatID", SqlDbType.Int)
            parameterPasswordCatID.Value = PasswordCatID
            sqlCommand.SelectCommand.Parameters.Add(parameterPasswordCatID)
            Dim dataSet As New DataSet
            sqlCommand.Fill(dataSet)
            sqlCommand.Dispose()
            sqlCommand = Nothing
            Return dataSet
        End Function

        ''' <summary>
        ''' Stores a user name and password for one user and category and returns whatever result
        ''' sets the procedure produces.
        ''' </summary>
        Public Function AddUserPasswordData(ByVal UserID As Integer, ByVal PasswordCatID As Integer, ByVal UserName As String, ByVal Password As String) As DataSet
            'Create a SqlDataAdapater to wrap the proc
            Dim sqlCommand As SqlDataAdapter
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlDataAdapter("Portal_AddUserPasswordData", myConnection)
            sqlCommand.SelectCommand.CommandType = CommandType.StoredProcedure
            Dim parameterUserID As New SqlParameter("@UserID", SqlDbType.Int)
            parameterUserID.Value = UserID
            sqlCommand.SelectCommand.Parameters.Add(parameterUserID)
            Dim parameterPasswordCatID As New SqlParameter("@PasswordCatID", SqlDbType.Int)
            parameterPasswordCatID.Value = PasswordCatID
            sqlCommand.SelectCommand.Parameters.Add(parameterPasswordCatID)
            ' @UserName and @Password are VarChar(50), which is non-Unicode, unlike the NVarChar
            ' @Name used in GetUserPasswordData.
            Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.VarChar, 50)
            parameterUserName.Value = UserName
            sqlCommand.SelectCommand.Parameters.Add(parameterUserName)
            Dim parameterPassword As New SqlParameter("@Password", SqlDbType.VarChar, 50)
            parameterPassword.Value = Password
            sqlCommand.SelectCommand.Parameters.Add(parameterPassword)

            Dim dataSet As New DataSet
            ' The write runs through Fill on SelectCommand, so the procedure executes here. If it
            ' returns no result set, the DataSet has no tables.
            sqlCommand.Fill(dataSet)
            sqlCommand.Dispose()
            sqlCommand = Nothing
            Return dataSet
        End Function

        ''' <summary>
        ''' Same parameters and types as AddUserPasswordData, but calls
        ''' Portal_UpdateUserPasswordData.
        ''' </summary>
        Public Function UpdateUserPasswordData(ByVal UserID As Integer, ByVal PasswordCatID As Integer, ByVal UserName As String, ByVal Password As String) As DataSet
            'Create a SqlDataAdapater to wrap the proc
            Dim sqlCommand As SqlDataAdapter
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlDataAdapter("Portal_UpdateUserPasswordData", myConnection)
            sqlCommand.SelectCommand.CommandType = CommandType.StoredProcedure
            Dim parameterUserID As New SqlParameter("@UserID", SqlDbType.Int)
            parameterUserID.Value = UserID
            sqlCommand.SelectCommand.Parameters.Add(parameterUserID)
            Dim parameterPasswordCatID As New SqlParameter("@PasswordCatID", SqlDbType.Int)
            parameterPasswordCatID.Value = PasswordCatID
            sqlCommand.SelectCommand.Parameters.Add(parameterPasswordCatID)
            Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.VarChar, 50)
            parameterUserName.Value = UserName
            sqlCommand.SelectCommand.Parameters.Add(parameterUserName)
            Dim parameterPassword As New SqlParameter("@Password", SqlDbType.VarChar, 50)
            parameterPassword.Value = Password
            sqlCommand.SelectCommand.Parameters.Add(parameterPassword)
            Dim dataSet As New DataSet
            sqlCommand.Fill(dataSet)
            sqlCommand.Dispose()
            sqlCommand = Nothing
            Return dataSet
        End Function

        ''' <summary>
        ''' Deletes a password category and then the rows in Portal_UserCatPasswords with the same
        ''' PasswordCatID. Returns False only when a SqlException is thrown.
        ''' </summary>
        Public Function DeletePortalUserPasswordCat(ByVal id As Integer) As Boolean
            'Returns true if database was updated, false otherwise
            Dim sqlCommand As SqlCommand
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlCommand("delete from Portal_UserPasswordCats where PasswordCatID=@PasswordCatID", myConnection)
            sqlCommand.Parameters.AddWithValue("@PasswordCatID", id)
            Try
                ' ExecuteNonQuery needs the shared connection to be open already. Unlike Fill, it
                ' does not open a closed connection itself.
                sqlCommand.ExecuteNonQuery()
                'Now delete any child records related to this in another table
                sqlCommand.CommandText = "delete from Portal_UserCatPasswords where PasswordCatID=@PasswordCatID"
                ' Only CommandText changes, and the parameter collection is kept. This second
                ' delete therefore reuses @PasswordCatID with the same id.
                sqlCommand.ExecuteNonQuery()
                sqlCommand.Dispose()
                sqlCommand = Nothing
                ' The affected-row count is not checked, so an id with no matching category still
                ' returns True.
                Return True
            Catch sqlException As SqlException
                sqlCommand.Dispose()
                sqlCommand = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Renames a password category. Returns False only when a SqlException is thrown.
        ''' </summary>
        Public Function EditPortalUserPasswordCat(ByVal id As Integer, ByVal Name As String) As Boolean
            'Returns true if database was updated, false otherwise
            Dim sqlCommand As SqlCommand
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlCommand("update Portal_UserPasswordCats set PasswordCatTitle=@Name where PasswordCatID=@PasswordCatID", myConnection)
            ' A Nothing Name is sent as an empty string. A parameter whose Value is Nothing counts
            ' as not supplied, and the statement would then fail.
            sqlCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
            sqlCommand.Parameters.AddWithValue("@PasswordCatID", id)
            Try
                sqlCommand.ExecuteNonQuery()
                sqlCommand.Dispose()
                sqlCommand = Nothing
                ' True only means no SqlException occurred. An id with no matching row updates
                ' nothing and still returns True.
                Return True
            Catch sqlException As SqlException
                sqlCommand.Dispose()
                sqlCommand = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts a category with the given title only. Returns False only when a SqlException is
        ''' thrown.
        ''' </summary>
        Public Function AddPortalUserPasswordCat(ByVal Name As String) As Boolean
            'Returns true if database was updated, false otherwise
            Dim sqlCommand As SqlCommand
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlCommand("insert into Portal_UserPasswordCats (PasswordCatTitle) VALUES (@Name)", myConnection)
            ' Coalesced as in EditPortalUserPasswordCat, so a Nothing Name is stored as an empty
            ' title.
            sqlCommand.Parameters.AddWithValue("@Name", If(Name, String.Empty))
            Try
                sqlCommand.ExecuteNonQuery()
                sqlCommand.Dispose()
                sqlCommand = Nothing
                Return True
            Catch sqlException As SqlException
                sqlCommand.Dispose()
                sqlCommand = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Takes no parameters. The table is empty, not Nothing, when no categories exist.
        ''' </summary>
        Public Function GetUserPasswordCats() As DataTable
            'Returns a table of user password categories
            'Create an SqlCommand to wrap the proc
            Dim sqlCommand As SqlCommand
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlCommand("Portal_GetUserPasswordCats", myConnection)
            sqlCommand.CommandType = CommandType.StoredProcedure
            'Create a table to store the returned data
            Dim dataTable As New DataTable
            'Create adapter to fill the table
            Dim sqlAdapter As New SqlDataAdapter(sqlCommand)
            sqlAdapter.Fill(dataTable)
            'Clean up and return our populated table to the user
            sqlCommand.Dispose()
            sqlCommand = Nothing
            sqlAdapter.Dispose()
            sqlAdapter = Nothing
            Return dataTable
        End Function

        ''' <summary>
        ''' Takes no parameters. The table is empty, not Nothing, when no task types exist.
        ''' </summary>
        Public Function GetTaskTypes() As DataTable
            'Returns a table of the various task types
            'Create an SqlCommand to wrap the proc
            Dim sqlCommand As SqlCommand
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection
            sqlCommand = New SqlCommand("Portal_GetTaskTypes", myConnection)
            sqlCommand.CommandType = CommandType.StoredProcedure
            'Create a table to store the returned data
            Dim dataTable As New DataTable
            'Create adapter to fill the table
            Dim sqlAdapter As New SqlDataAdapter(sqlCommand)
            sqlAdapter.Fill(dataTable)
            'Clean up and return our populated table to the user
            sqlCommand.Dispose()
            sqlCommand = Nothing
            sqlAdapter.Dispose()
            sqlAdapter = Nothing
            Return dataTable
        End Function

        ''' <summary>
        ''' The GetSingleLink method returns a DataTable containing just the 
        ''' specified link.  It calls the Portal_GetSingleLink 
        ''' stored procedure
        ''' </summary>
        Public Function GetSingleLink(ByVal itemId As Integer) As DataTable

            ' Like the other read methods, this relies on Fill to open a closed connection.
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create Instance of Command Object passing n stored procedure name 
            Dim myCommand As New SqlCommand("Portal_GetSingleLink", myConnection)

            'Mark the Command as SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC 
            Dim parameterItemId As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            parameterItemId.Value = itemId
            myCommand.Parameters.Add(parameterItemId)

            'Execute the command and save table 

            Dim table As New DataTable

            Dim adapter As New SqlDataAdapter(myCommand)

            adapter.Fill(table)

            myCommand.Dispose()
            myCommand = Nothing

            adapter.Dispose()
            adapter = Nothing

            Return table

        End Function

#Region "Delete Task"


        ''' <summary>
        ''' Deletes one task by id. An id with no matching row raises no error here, and SQL errors
        ''' propagate as SqlException.
        ''' </summary>
        Public Sub DeleteTask(ByVal itemID As Integer)

            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create instance of Command object passing stored procedure and connection to constructor 

            Dim myCommand As New SqlCommand("Portal_DeleteTask", myConnection)

            'Set command type to stored procedure 

            myCommand.CommandType = CommandType.StoredProcedure

            'Add parameters 

            Dim parameterItemId As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            parameterItemId.Value = itemID

            myCommand.Parameters.Add(parameterItemId)

            'Execute the Command 

            myCommand.ExecuteNonQuery()

            myCommand.Dispose()
            myCommand = Nothing
        End Sub


#End Region

#Region "AddLink"

        ''' <summary>
        ''' The AddLink method adds a new link item.
        ''' It calls the Portal_AddLink stored procedure.
        ''' </summary>
        Public Function AddLink(ByVal moduleId As Integer, _
                                ByVal itemId As Integer, _
                                ByVal userName As String, _
                                ByVal title As String, _
                                ByVal url As String, _
                                ByVal mobileUrl As String, _
                                ByVal viewOrder As Integer, _
                                ByVal description As String) As Integer

            'If an UserName was not passed in, we'll default it to "unknown"

            If userName.Length < 1 Then
                ' An empty userName is stored as "unknown". The Length test requires userName not
                ' to be Nothing.
                userName = "unknown"
            End If

            'Create Instance of Connection and Command Object 
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create Instance of Command Object passing stored proc name 
            Dim myCommand As New SqlCommand("Portal_AddLink", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC 

            'Add an @ItemID output param
            Dim parameterItemId As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            ' Output only, so no input value is sent. ExecuteNonQuery fills in its Value when the
            ' call returns.
            parameterItemId.Direction = ParameterDirection.Output
            myCommand.Parameters.Add(parameterItemId)

            'Add @ModuleID parameter
            Dim parameterModuleId As New SqlParameter("@ModuleID", SqlDbType.Int, 4)
            parameterModuleId.Value = moduleId
            myCommand.Parameters.Add(parameterModuleId)

            'Add @UserName parameter
            Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
            ' All NVarChar(100) values here are cut to 100 characters before they are sent.
            parameterUserName.Value = userName
            myCommand.Parameters.Add(parameterUserName)

            'Add @Title parameter
            Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 100)
            parameterTitle.Value = title
            myCommand.Parameters.Add(parameterTitle)

            'Add @Description parameter
            Dim parameterDescription As New SqlParameter("@Description", SqlDbType.NVarChar, 100)
            parameterDescription.Value = description
            myCommand.Parameters.Add(parameterDescription)

            'Add @Url parameter
            Dim parameterUrl As New SqlParameter("@Url", SqlDbType.NVarChar, 100)
            parameterUrl.Value = url
            myCommand.Parameters.Add(parameterUrl)

            'Add @MobileUrl parameter
            Dim parameterMobileUrl As New SqlParameter("@MobileUrl", SqlDbType.NVarChar, 100)
            parameterMobileUrl.Value = mobileUrl
            myCommand.Parameters.Add(parameterMobileUrl)

            'Add @ViewOrder parameter
            Dim parameterViewOrder As New SqlParameter("@ViewOrder", SqlDbType.Int, 4)
            parameterViewOrder.Value = viewOrder
            myCommand.Parameters.Add(parameterViewOrder)

            'Execute the command
            myCommand.ExecuteNonQuery()

            ' Disposing the command does not clear parameterItemId, which is still read below for
            ' the new id.
            myCommand.Dispose()
            myCommand = Nothing

            'Return the itemId of the newly created line item
            Return CInt(parameterItemId.Value)

        End Function

#End Region

#Region "Add Task"

        ''' <summary>
        ''' Adds a task. The password category, Url and UrlSuffix parameters are sent only when the
        ''' conditions below hold, so the procedure can receive a call without them.
        ''' </summary>
        Public Function AddTask(ByVal ItemType As Integer, _
                                ByVal UsePasswordCat As Boolean, _
                                ByVal PasswordCatID As Integer, _
                                ByVal ModuleID As Integer, _
                                ByVal Title As String, _
                                ByVal Url As String, _
                                ByVal UrlSuffix As String, _
                                ByVal viewOrder As Integer) As Boolean
            'Create Instance of Connection and Command Object 
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create Instance of Command Object passing stored proc name 
            Dim myCommand As New SqlCommand("Portal_AddTask", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC 
            'Add @ItemType parameter
            Dim parameterItemType As New SqlParameter("@ItemType", SqlDbType.Int, 4)
            ' This value is sent as given.
            parameterItemType.Value = ItemType
            myCommand.Parameters.Add(parameterItemType)

            ' When UsePasswordCat is False, neither @UsePasswordCat nor @PasswordCatID is sent.
            ' @UsePasswordCat therefore only ever goes out as 1, and PasswordCatID is ignored
            ' otherwise.
            If UsePasswordCat Then
                'Add @UsePasswordCat parameter
                Dim parameterUsePasswordCat As New SqlParameter("@UsePasswordCat", SqlDbType.Bit)
                parameterUsePasswordCat.Value = UsePasswordCat
                myCommand.Parameters.Add(parameterUsePasswordCat)
                'Add @PasswordCatID parameter
                Dim parameterPasswordCatID As New SqlParameter("@PasswordCatID", SqlDbType.Int)
                parameterPasswordCatID.Value = PasswordCatID
                myCommand.Parameters.Add(parameterPasswordCatID)
            End If
            'Add @ModuleID parameter
            Dim parameterModuleId As New SqlParameter("@ModuleID", SqlDbType.Int)
            parameterModuleId.Value = ModuleID
            myCommand.Parameters.Add(parameterModuleId)

            'Add @Title parameter
            Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 100)
            ' A Title longer than 100 characters is cut to 100 before it is sent.
            parameterTitle.Value = Title
            myCommand.Parameters.Add(parameterTitle)

            ' In VB a Nothing string equals "", so a Nothing or empty Url leaves out @Url entirely
            ' instead of sending an empty value.
            If Url <> "" Then
                'Handle special case needed by tree control      
                If ItemType = 3 Then
                    ' For example, "docs\guide\intro.htm" becomes "docs/guide/intro.htm". Only
                    ' ItemType 3 is converted; other types keep their backslashes.
                    Url = Replace(Url, "\", "/")
                End If
                'Add @Url parameter
                Dim parameterUrl As New SqlParameter("@Url", SqlDbType.NVarChar, 250)
                parameterUrl.Value = Url
                myCommand.Parameters.Add(parameterUrl)
            End If

            ' As with Url, a Nothing or empty UrlSuffix leaves out @UrlSuffix entirely.
            If UrlSuffix <> "" Then
                'Add @UrlSuffix parameter
                Dim parameterUrlSuffix As New SqlParameter("@UrlSuffix", SqlDbType.NVarChar, 250)
                ' Values longer than 250 characters are cut to 250 before they are sent.
                parameterUrlSuffix.Value = UrlSuffix
                myCommand.Parameters.Add(parameterUrlSuffix)
            End If

            'Add @ViewOrder parameter
            Dim parameterViewOrder As New SqlParameter("@ViewOrder", SqlDbType.Int, 4)
            parameterViewOrder.Value = viewOrder
            myCommand.Parameters.Add(parameterViewOrder)

            'Execute the command
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()
            myCommand = Nothing

            ' Reaching this point means the insert ran. A failed insert surfaces as an exception
            ' from ExecuteNonQuery instead.
            Return True
        End Function

#End Region

#Region "Update Task"

        ''' <summary>
        ''' Updates the task identified by ItemID. The optional parameters follow the same rules as
        ''' in AddTask.
        ''' </summary>
        Public Function UpdateTask(ByVal ItemID As Integer, _
                                   ByVal ItemType As Integer, _
                                   ByVal UsePasswordCat As Boolean, _
                                   ByVal PasswordCatID As Integer, _
                                   ByVal ModuleID As Integer, _
                                   ByVal Title As String, _
                                   ByVal Url As String, _
                                   ByVal UrlSuffix As String, _
                                   ByVal viewOrder As Integer) As Boolean
            'Create Instance of Connection and Command Object 
            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create Instance of Command Object passing stored proc name 
            Dim myCommand As New SqlCommand("Portal_UpdateTask", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC Parameters
            'Add @ItemID parameter
            Dim parameterItemID As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            parameterItemID.Value = ItemID
            myCommand.Parameters.Add(parameterItemID)
            'Add @ItemType parameter
            Dim parameterItemType As New SqlParameter("@ItemType", SqlDbType.Int, 4)
            parameterItemType.Value = ItemType
            myCommand.Parameters.Add(parameterItemType)
            ' When False, neither password category parameter is sent, the same as in AddTask.
            If UsePasswordCat Then
                'Add @UsePasswordCat parameter
                Dim parameterUsePasswordCat As New SqlParameter("@UsePasswordCat", SqlDbType.Bit)
                parameterUsePasswordCat.Value = UsePasswordCat
                myCommand.Parameters.Add(parameterUsePasswordCat)
                'Add @PasswordCatID parameter
                Dim parameterPasswordCatID As New SqlParameter("@PasswordCatID", SqlDbType.Int)
                parameterPasswordCatID.Value = PasswordCatID
                myCommand.Parameters.Add(parameterPasswordCatID)
            End If
            'Add @ModuleID parameter
            Dim parameterModuleId As New SqlParameter("@ModuleID", SqlDbType.Int)
            parameterModuleId.Value = ModuleID
            myCommand.Parameters.Add(parameterModuleId)
            'Add @Title parameter
            Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 100)
            parameterTitle.Value = Title
            myCommand.Parameters.Add(parameterTitle)
            ' A Nothing or empty Url leaves out @Url, and ItemType 3 has its backslashes turned
            ' into forward slashes.
            If Url <> "" Then
                'Handle special case needed by tree control      
                If ItemType = 3 Then
                    Url = Replace(Url, "\", "/")
                End If
                'Add @Url parameter
                Dim parameterUrl As New SqlParameter("@Url", SqlDbType.NVarChar, 250)
                parameterUrl.Value = Url
                myCommand.Parameters.Add(parameterUrl)
            End If
            ' A Nothing or empty UrlSuffix leaves out @UrlSuffix.
            If UrlSuffix <> "" Then
                'Add @UrlSuffix parameter
                Dim parameterUrlSuffix As New SqlParameter("@UrlSuffix", SqlDbType.NVarChar, 250)
                parameterUrlSuffix.Value = UrlSuffix
                myCommand.Parameters.Add(parameterUrlSuffix)
            End If
            'Add @ViewOrder parameter
            Dim parameterViewOrder As New SqlParameter("@ViewOrder", SqlDbType.Int, 4)
            parameterViewOrder.Value = viewOrder
            myCommand.Parameters.Add(parameterViewOrder)

            'Execute the command
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()
            myCommand = Nothing

            ' Reaching this point means the update ran. A failed update surfaces as an exception
            ' from ExecuteNonQuery instead.
            Return True

        End Function

#End Region

#Region "Update Link"

        ''' <summary>
        ''' Updates a link identified by itemId. userName must not be Nothing, and an empty one is
        ''' stored as "unknown".
        ''' </summary>
        Public Sub UpdateLink(ByVal moduleId As Integer, _
                                ByVal itemId As Integer, _
                                ByVal userName As String, _
                                ByVal title As String, _
                                ByVal url As String, _
                                ByVal mobileUrl As String, _
                                ByVal viewOrder As Integer, _
                                ByVal description As String)

            'If an UserName was not passed in, we'll default it to "unknown"

            If userName.Length < 1 Then
                userName = "unknown"
            End If

            'Create Instance of Connection and Command Object 

            Dim myConnection As SqlConnection = [Global].NSPortalDatabase.Connection

            'Create Instance of Command Object passing stored proc name 

            Dim myCommand As New SqlCommand("Portal_UpdateLink", myConnection)

            'Mark the Command as a SPROC 
            myCommand.CommandType = CommandType.StoredProcedure

            'Add Parameters to SPROC Parameters 

            Dim parameterItemId As New SqlParameter("@ItemID", SqlDbType.Int, 4)
            parameterItemId.Value = itemId
            myCommand.Parameters.Add(parameterItemId)

            ' Every NVarChar(100) value in this method is cut to 100 characters before it is sent.
            Dim parameterUserName As New SqlParameter("@UserName", SqlDbType.NVarChar, 100)
            parameterUserName.Value = userName
            myCommand.Parameters.Add(parameterUserName)

            Dim parameterTitle As New SqlParameter("@Title", SqlDbType.NVarChar, 100)
            parameterTitle.Value = title

            myCommand.Parameters.Add(parameterTitle)

            Dim parameterDescription As New SqlParameter("@Description", SqlDbType.NVarChar, 100)
            parameterDescription.Value = description
            myCommand.Parameters.Add(parameterDescription)

            Dim parameterUrl As New SqlParameter("@Url", SqlDbType.NVarChar, 100)
            parameterUrl.Value = url
            myCommand.Parameters.Add(parameterUrl)

            Dim parameterMobileUrl As New SqlParameter("@MobileUrl", SqlDbType.NVarChar, 100)
            parameterMobileUrl.Value = mobileUrl
            myCommand.Parameters.Add(parameterMobileUrl)

            Dim parameterViewOrder As New SqlParameter("@ViewOrder", SqlDbType.Int, 4)
            parameterViewOrder.Value = viewOrder
            myCommand.Parameters.Add(parameterViewOrder)

            'Execute the command 
            myCommand.ExecuteNonQuery()
            ' ExecuteNonQuery above requires the shared connection to be open, and a SqlException
            ' propagates to the caller.
            myCommand.Dispose()
            myCommand = Nothing

        End Sub

#End Region
    End Class

End Namespace

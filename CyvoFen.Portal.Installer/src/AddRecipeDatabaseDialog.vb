' Collects a SQL Server name, two database names and an authentication choice, then prepares both
' databases and hands back connection strings for them. On load, the server list is filled from
' network discovery and defaults are set. Opening either database dropdown connects through SMO
' with the current credentials and lists user databases. Pressing OK runs DoDatabaseInstall, which
' validates input, connects, checks the server's major version, creates or checks each database,
' loads schema and data from resources, and only then rewrites the two connection-string fields.
' The base class's OK handling runs only when that install returns True.
Imports System.ComponentModel
Imports System.Data.Sql
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Public Class AddRecipeDatabaseDialog
    Inherits WizardDialogBase

    ''' <summary>
    ''' These defaults point at the local server with integrated security and stay in place until an
    ''' install succeeds, since only the end of DoDatabaseInstall reassigns these fields.
    ''' </summary>
    Dim m_RecipePortalConnectionString As String = "server=.;database=recipe.portal;trusted_connection=true;"
    Dim m_RecipeSystemConnectionString As String = "server=.;database=recipe.system;trusted_connection=true;"

    ''' <summary>
    ''' Read-only to callers; the value changes only after both databases have been prepared, so
    ''' reading it after a successful OK gives the string built from the user's entries.
    ''' </summary>
    Public ReadOnly Property RecipePortalConnectionString As String
        Get
            Return m_RecipePortalConnectionString
        End Get
    End Property

    Public ReadOnly Property RecipeSystemConnectionString As String
        Get
            Return m_RecipeSystemConnectionString
        End Get
    End Property

    ''' <inheritdoc />
    Protected Overrides Sub OnOkClicked()
        ' The form is disabled while the install runs so inputs cannot change and OK cannot be
        ' pressed again mid-install; it is re-enabled afterwards, so on failure the dialog stays
        ' open for corrections.
        Me.Enabled = False
        ' Only a True result lets the base class complete the OK action; on False the failing step
        ' has already shown its own message.
        If DoDatabaseInstall Then
            MyBase.OnOkClicked()
        End If
        Me.Enabled = True
    End Sub

    Private Sub opt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles optSQLAuthentication.CheckedChanged, optWindowsAuth.CheckedChanged
        'whenever we click a option reset our password controls to the same enabled value
        Me.txtSQLPassword.Enabled = Me.optSQLAuthentication.Checked
        Me.txtSQLUserName.Enabled = Me.optSQLAuthentication.Checked
        Me.lblSQLPassword.Enabled = Me.optSQLAuthentication.Checked
        Me.lblSQLUserName.Enabled = Me.optSQLAuthentication.Checked
    End Sub

    Private Sub AddRecipeDatabaseDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Me.Load

        ' Discovery failures are shown with the full exception text but do not stop loading; the
        ' defaults below are still applied.
        Try
            'get a list of the servers on the network
            Using table As System.Data.DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
                ' GetDataSources can return an empty table when no servers answer, and then the
                ' combo simply stays empty.
                If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                    ' Rows with an empty Version are skipped, and a Version string such as 8.0.194
                    ' parses to Major 8 and is skipped too; a string that Version cannot parse
                    ' throws and ends the whole loop in the Catch below.
                    For Each row As System.Data.DataRow In table.Rows
                        'only add versions of 9 or greater (2005 or greater, greater than 2000)
                        If row("Version").ToString.Length > 0 AndAlso New Version(row("Version").ToString).Major >= 9 Then
                            ' Named instances are listed as server\instance, e.g. ServerName SQL01
                            ' with InstanceName EXPRESS becomes SQL01\EXPRESS, while a default
                            ' instance is listed by server name alone.
                            If row("InstanceName").ToString.Length > 0 Then
                                Me.cmbServers.Items.Add(String.Format("{0}\{1}", row("ServerName").ToString, row("InstanceName").ToString))
                            Else
                                Me.cmbServers.Items.Add(row("ServerName").ToString)
                            End If
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        ' Set after the list is filled, so the local machine name appears even when discovery
        ' found nothing; the combo text is free-form and need not match a listed item.
        Me.cmbServers.Text = Environment.MachineName 'set the servers default
        Me.cmbPortalDatabases.Text = "Recipe.Portal"
        Me.cmbRecipeDatabases.Text = "Recipe.System"
        ' When this changes the selected option, opt_CheckedChanged runs and disables the SQL
        ' username and password controls.
        Me.optWindowsAuth.Checked = True
    End Sub

    Private Sub cmbPortalDatabases_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmbPortalDatabases.DropDown
        ' Each dropdown reloads its list every time it opens, so a changed server name or
        ' credentials is picked up without reopening the form.
        Me.PopulateDatabaseDropdown(Me.cmbPortalDatabases)
    End Sub

    Private Sub cmbRecipeDatabases_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles cmbRecipeDatabases.DropDown
        Me.PopulateDatabaseDropdown(Me.cmbRecipeDatabases)
    End Sub

    Private Sub PopulateDatabaseDropdown(ByVal combo As ComboBox)
        Dim smoServer As Microsoft.SqlServer.Management.Smo.Server = Nothing

        'clear out items in the combo box
        combo.Items.Clear()
        'attempt to populate the dropdown with available databases
        Try
            'create a server connection using windows or sql authentication
            If Me.optWindowsAuth.Checked Then
                ' With Windows authentication SMO connects as the current process identity;
                ' otherwise a ServerConnection carries the typed username and password.
                smoServer = New Microsoft.SqlServer.Management.Smo.Server(Me.cmbServers.Text)
            Else
                smoServer = New Microsoft.SqlServer.Management.Smo.Server( _
                        New Microsoft.SqlServer.Management.Common.ServerConnection(Me.cmbServers.Text, Me.txtSQLUserName.Text, Me.txtSQLPassword.Text))
            End If

            'iterate through the databases on the server
            For Each db As Database In smoServer.Databases

                'we don't want system databases, just user databases
                If Not db.IsSystemObject Then

                    'add the database to the list
                    combo.Items.Add(db.Name)
                End If
            Next
        Catch ex As Exception
            ' The items were cleared before connecting, so after a failure the list is empty but
            ' any typed text remains.
            MessageBox.Show("There was an error connecting to the server. " & ex.Message.ToString(), "Cannot connect", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after every step succeeds, in this order: input checks, connection,
    ''' version check, portal database, recipe database, schema loads, connection strings. Each
    ''' failing step shows its own message, focuses the offending control where there is one, and
    ''' returns False, leaving the connection-string fields unchanged.
    ''' </summary>
    Private Function DoDatabaseInstall() As Boolean
        Dim PortalDatabase As Database
        Dim RecipeDatabase As Database
        Dim smoServer As Microsoft.SqlServer.Management.Smo.Server

        Try
            'make sure we have a server name
            If Me.cmbServers.Text.Length = 0 Then
                MessageBox.Show("You must specify a server name.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.cmbServers.Focus()
                Return False
            End If

            'make sure we have a catalog name
            If Me.cmbPortalDatabases.Text.Length = 0 Then
                MessageBox.Show("You must specify a portal database.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.cmbPortalDatabases.Focus()
                Return False
            End If

            'make sure we have a catalog name
            If Me.cmbRecipeDatabases.Text.Length = 0 Then
                MessageBox.Show("You must specify a recipe database.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.cmbRecipeDatabases.Focus()
                Return False
            End If

            'if we are choosing to use sql authentication evaluate the users input to make sure the required fields are there
            If Me.optSQLAuthentication.Checked Then
                'make sure we have a username
                If Me.txtSQLUserName.Text.Length = 0 Then
                    ' Username and password are required only for SQL authentication; with Windows
                    ' authentication their contents are ignored.
                    MessageBox.Show("You must specify a username.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.txtSQLUserName.Focus()
                    Return False
                End If

                'make sure we have a password
                If Me.txtSQLPassword.Text.Length = 0 Then
                    MessageBox.Show("You must specify a password.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.txtSQLPassword.Focus()
                    Return False
                End If
            End If

            'try our server to see if we can connect to the server
            smoServer = Nothing
            ' Constructing an SMO Server object need not open a connection, so bad credentials may
            ' surface only at the first property read below, where the outer Catch reports them.
            Try
                If Me.optWindowsAuth.Checked Then
                    smoServer = New Microsoft.SqlServer.Management.Smo.Server(Me.cmbServers.Text)
                Else
                    smoServer = New Microsoft.SqlServer.Management.Smo.Server( _
                        New Microsoft.SqlServer.Management.Common.ServerConnection(Me.cmbServers.Text, Me.txtSQLUserName.Text, Me.txtSQLPassword.Text))
                End If
            Catch ex As Exception
                MessageBox.Show("Invalid Connection Information." & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End Try

            ' Returns False with no message if construction left the server unset without
            ' throwing.
            If smoServer Is Nothing Then Return False

            'check the servers version to ensure we have the correct version
            If smoServer.Version.Major < 9 Then
                ' Major 9 is the lowest accepted, the same threshold used when filtering the
                ' discovered server list at load.
                MessageBox.Show("SQL Server Version is too low. This software requires at least SQL Server 2005." & Environment.NewLine & _
                                "Your current version is " & smoServer.Version.ToString, _
                                "Wrong Version", _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            'try creating the database
            PortalDatabase = smoServer.Databases.Item(Me.cmbPortalDatabases.Text)
            ' Databases.Item returns Nothing for a name the server lacks, which triggers creation;
            ' an existing database is reused only when the login holds db_owner rights on it,
            ' because the steps below run schema scripts and updates against it.
            If PortalDatabase Is Nothing Then
                Try
                    'the catalog does not exist so create it
                    PortalDatabase = New Database(smoServer, Me.cmbPortalDatabases.Text)
                    ' A permission or naming failure from Create is caught and reported together
                    ' with the database name.
                    PortalDatabase.Create()
                Catch ex As Exception
                    MessageBox.Show("Unable to create portal database " & Me.cmbPortalDatabases.Text & ". " _
                                    & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End Try
            Else
                If Not PortalDatabase.IsDbOwner Then
                    MessageBox.Show("Unable to create portal database " & Me.cmbPortalDatabases.Text & ". You must have DbOwner permissions.", _
                                   "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
            End If

            'try creating the database
            RecipeDatabase = smoServer.Databases.Item(Me.cmbRecipeDatabases.Text)
            ' Same create-or-verify sequence as the portal database; if this step fails, a portal
            ' database created above is left in place.
            If RecipeDatabase Is Nothing Then
                Try
                    'the catalog does not exist so create it
                    RecipeDatabase = New Database(smoServer, Me.cmbRecipeDatabases.Text)
                    RecipeDatabase.Create()
                Catch ex As Exception
                    MessageBox.Show("Unable to create recipe database " & Me.cmbRecipeDatabases.Text & ". " _
                                    & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End Try
            Else
                If Not RecipeDatabase.IsDbOwner Then
                    MessageBox.Show("Unable to create recipe database " & Me.cmbRecipeDatabases.Text & ". You must have DbOwner permissions.", _
                                   "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return False
                End If
            End If

            'load the schema into the database
            Try
                ' An existing ModuleDefinitions table marks a portal that already has its schema,
                ' so only the Recipe Viewer row is repointed to the new module control; otherwise
                ' the schema script runs before the data script so the tables exist before rows
                ' are inserted.
                If PortalDatabase.Tables.Contains("ModuleDefinitions") Then
                    'update to the new ui
                    PortalDatabase.ExecuteNonQuery("UPDATE ModuleDefinitions SET DesktopSrc='RecipeModules/RecipeModule.ascx' WHERE FriendlyName='Recipe Viewer'")
                Else
                    PortalDatabase.ExecuteNonQuery(My.Resources.RecipePortalSchema)
                    PortalDatabase.ExecuteNonQuery(My.Resources.RecipePortalData)
                End If

            Catch ex As Exception
                MessageBox.Show("Unable to create portal database schema and insert data. " _
                                & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End Try

            'load the schema into the database
            Try
                ' The base schema script runs only when the Recipe.Systems table is missing, while
                ' the update script below runs on every install, so repeating an install reapplies
                ' it to an already-updated database.
                If Not RecipeDatabase.Tables.Contains("Recipe.Systems") Then
                    RecipeDatabase.ExecuteNonQuery(My.Resources.RecipeSystemSchema)
                End If

                'add/update recipe system schema
                RecipeDatabase.ExecuteNonQuery(My.Resources.CyvoFen_Recipe_Update)
            Catch ex As Exception
                MessageBox.Show("Unable to create recipe database schema. " _
                                & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End Try

            'build the connection strings for the chosen authentication
            If Me.optWindowsAuth.Checked Then
                ' Built from the same text the user entered, e.g. server SQL01 and database
                ' Recipe.Portal give server=SQL01;database=Recipe.Portal;trusted_connection=true;.
                m_RecipePortalConnectionString = String.Format("server={0};database={1};trusted_connection=true;", _
                Me.cmbServers.Text, Me.cmbPortalDatabases.Text)

                m_RecipeSystemConnectionString = String.Format("server={0};database={1};trusted_connection=true;", _
                Me.cmbServers.Text, Me.cmbRecipeDatabases.Text)
            Else
                ' SQL authentication places the typed username and password into uid and pwd for
                ' both strings.
                m_RecipePortalConnectionString = String.Format("server={0};database={1};uid={2};pwd={3};", _
                Me.cmbServers.Text, Me.cmbPortalDatabases.Text, Me.txtSQLUserName.Text, Me.txtSQLPassword.Text)

                m_RecipeSystemConnectionString = String.Format("server={0};database={1};uid={2};pwd={3};", _
                Me.cmbServers.Text, Me.cmbRecipeDatabases.Text, Me.txtSQLUserName.Text, Me.txtSQLPassword.Text)
            End If

            'memory cleanup
            PortalDatabase = Nothing
            RecipeDatabase = Nothing
            smoServer = Nothing
            ' Reaching here means both databases exist and have their schema, so OnOkClicked lets
            ' the base class finish.
            Return True

        Catch ex As Exception
            ' Catches anything the inner blocks did not handle, such as a connection failure first
            ' noticed when Version or Databases is read.
            MessageBox.Show("Unable to create recipe database schema. " _
                            & ex.Message.ToString(), "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try
    End Function
End Class

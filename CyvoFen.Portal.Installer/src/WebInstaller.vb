Imports System.IO
Imports System.Configuration.Install
Imports System.Configuration
Imports System.ComponentModel

<RunInstaller(True)> _
Public Class WebInstaller
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Performs the Installer Actions
    ''' </summary>
    ''' <param name="stateSaver"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        Log("Starting WebInstaller.Install")

        'Find the config file.
        Dim webConfigPath As String = System.IO.Path.GetDirectoryName(Me.Context.Parameters("assemblypath"))
        Dim config As System.Configuration.Configuration = Nothing

        ' Drop the last folder so web.config is looked for one level above the assembly's folder,
        ' e.g. C:\site\bin\Setup.dll gives C:\site\web.config. A directory with no separator makes
        ' LastIndexOf return -1, and Substring then throws.
        webConfigPath = webConfigPath.Substring(0, webConfigPath.LastIndexOf(Path.DirectorySeparatorChar))

        webConfigPath = Path.Combine(webConfigPath, "web.config")

        Log("Config File Path: {0}", webConfigPath)

        If Not File.Exists(webConfigPath) Then
            Throw New InstallException("Unable to locate web.config")
        End If

        config = LoadWebConfig(webConfigPath)

        If config Is Nothing Then
            Throw New InstallException("Unable to load web.config")
        End If


        ' Only the exact value "1" runs the database step. A missing or other value skips it.
        If Me.Context.Parameters("INSTALLDATABASE") = "1" Then
            Log("Starting Database Installation")
            Try
                Using frmdb As New AddRecipeDatabaseDialog
                    If frmdb.ShowDialog() = DialogResult.OK Then
                        ' The "Portal" and "Recipe" entries and the appSetting "ConnectionString" must
                        ' already exist in web.config. A missing entry raises an exception inside this
                        ' Try and shows the error box.
                        Log("Saving database settings to web.config")

                        'Save the db connections strings
                        config.ConnectionStrings.ConnectionStrings("Portal").ConnectionString = frmdb.RecipePortalConnectionString
                        config.ConnectionStrings.ConnectionStrings("Recipe").ConnectionString = frmdb.RecipeSystemConnectionString
                        config.AppSettings.Settings("ConnectionString").Value = frmdb.RecipePortalConnectionString
                    Else
                        Log("User canceled the database setup")
                    End If
                End Using
            Catch ex As Exception
                'An error occurred, warn the user and continue or abort
                Dim msg = "An error was encountered while trying to install the database. " + Environment.NewLine + ex.Message

                Log("{0}", msg)
                ' Only Abort stops the install. Retry and Ignore both continue with the image
                ' cache step and save whatever was set.
                If MsgBox(msg, MsgBoxStyle.AbortRetryIgnore, "Recipe Viewer Database Install Error") = MsgBoxResult.Abort Then
                    Throw New InstallException("Unable to complete database installation.")
                End If
            End Try
        End If

        'For the sake of ease we will just change the image cache settings
        'based on what the user chose.
        Log("Saving image cache settings to web.config")
        ' Add the key first so the indexer below never returns Nothing. Nothing is written to disk
        ' until the single Save, so an Abort above leaves web.config unchanged.
        If config.AppSettings.Settings("CacheImages") Is Nothing Then
            config.AppSettings.Settings.Add("CacheImages", "false")
        End If

        ' Any value but "1", including a missing parameter, stores "false".
        If Me.Context.Parameters("ENABLEIMAGECACHE") = "1" Then
            config.AppSettings.Settings("CacheImages").Value = "true"
        Else
            config.AppSettings.Settings("CacheImages").Value = "false"
        End If

        'Save the settings
        config.Save(ConfigurationSaveMode.Minimal)
        Log("Settings Saved")
    End Sub

    ''' <summary>
    ''' Commits the install
    ''' </summary>
    ''' <param name="savedState"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        MyBase.Commit(savedState)
    End Sub

    ''' <summary>
    ''' Writes a formatted message to the install log
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Private Sub Log(ByVal message As String, ByVal ParamArray args As String())
        ' The message is a format string, so literal braces in it must be doubled or String.Format
        ' throws.
        Me.Context.LogMessage(String.Format(message, args))
    End Sub

    ''' <summary>
    ''' Attempts to load a web.config file.  If it is the only configuration
    ''' file in the directory this method will return the web.config config file.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>The web.config file</returns>
    ''' <remarks></remarks>
    Private Function LoadWebConfig(ByVal path As String) As System.Configuration.Configuration

        Dim retVal As System.Configuration.Configuration = Nothing
        If File.Exists(path) Then
            Dim map As New ExeConfigurationFileMap
            map.ExeConfigFilename = path
            ' Returns Nothing only when the file is missing. The mapping lets any path be opened
            ' as an exe configuration.
            retVal = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
        End If

        Return retVal
    End Function

End Class

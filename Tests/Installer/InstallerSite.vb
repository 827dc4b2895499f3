Imports System.Configuration.Install
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports CyvoFen.Portal.Installer

''' <summary>
''' The portal started on a copy of its site (PortalSite) and a display for the installer's dialog: when
''' DISPLAY is not set, an Xvfb of its own. Install runs WebInstaller as the setup runs it and drives
''' the dialog through its controls.
''' </summary>
Public Class InstallerSite
    Implements IDisposable

    Public ReadOnly Portal As New PortalSite()
    Private ReadOnly _xvfb As Process

    Public Sub New()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then
            _xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp -screen 0 1024x768x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Environment.SetEnvironmentVariable("DISPLAY", ":" & _xvfb.StandardOutput.ReadLine().Trim())
        End If
    End Sub

    Public ReadOnly Property WebConfig As String
        Get
            Return Path.Combine(Portal.SiteFolder, "web.config")
        End Get
    End Property

    ''' <summary>The SQL Server stand-in that start.sh wrote into web.config.</summary>
    Public ReadOnly Property Server As String
        Get
            Return Regex.Match(File.ReadAllText(WebConfig), "server=([^;]+);").Groups(1).Value
        End Get
    End Property

    Public Function Scalar(ByVal database As String, ByVal sql As String) As Object
        Using cn As New SqlClient.SqlConnection("server=" & Server & ";database=" & database & ";uid=sa;pwd=secret;"), cmd As New SqlClient.SqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs WebInstaller.Install with the database step; each step acts on the open dialog in turn (after
    ''' the message box that the one before may show). Gives back the texts of the message boxes.
    ''' </summary>
    Public Function Install(ByVal enableImageCache As String, ByVal ParamArray steps() As Action(Of Form)) As List(Of String)
        Dim messages As New List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim busy As Boolean = False
        ' Mono fires a timer again only after its Tick returns, so a second timer closes the message boxes
        ' that a step's click opens.
        Using stepTimer As New Timer With {.Interval = 100}, boxTimer As New Timer With {.Interval = 100}
            AddHandler boxTimer.Tick,
                Sub()
                    Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    If box Is Nothing Then Return
                    messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    box.Close()
                End Sub
            AddHandler stepTimer.Tick,
                Sub()
                    Dim dialog As Form = Application.OpenForms.OfType(Of AddRecipeDatabaseDialog)().FirstOrDefault()
                    If dialog Is Nothing OrElse busy Then Return
                    busy = True
                    ' No step left with the dialog still open: cancel, so that the test ends.
                    If pending.Count > 0 Then pending.Dequeue()(dialog) Else Click(dialog, "cmdCancel")
                    busy = False
                End Sub
            stepTimer.Start()
            boxTimer.Start()
            Using installer As New WebInstaller()
                installer.Context = New InstallContext()
                installer.Context.Parameters("assemblypath") = Path.Combine(Portal.SiteFolder, "bin", "CyvoFen.Portal.Installer.dll")
                installer.Context.Parameters("INSTALLDATABASE") = "1"
                installer.Context.Parameters("ENABLEIMAGECACHE") = enableImageCache
                installer.Install(New Hashtable())
            End Using
        End Using
        Return messages
    End Function

    ''' <summary>A step: the stand-in with a SQL login, the two database names.</summary>
    Public Function Fill(ByVal portalDatabase As String, ByVal recipeDatabase As String, ByVal password As String) As Action(Of Form)
        Return Sub(dialog)
                   Control(dialog, "cmbServers").Text = Server
                   CType(Control(dialog, "optSQLAuthentication"), RadioButton).Checked = True
                   Control(dialog, "txtSQLUserName").Text = "sa"
                   Control(dialog, "txtSQLPassword").Text = password
                   Control(dialog, "cmbPortalDatabases").Text = portalDatabase
                   Control(dialog, "cmbRecipeDatabases").Text = recipeDatabase
               End Sub
    End Function

    Public Shared Function Control(ByVal dialog As Form, ByVal name As String) As Control
        Return dialog.Controls.Find(name, True).Single()
    End Function

    Public Shared Sub Click(ByVal dialog As Form, ByVal button As String)
        CType(Control(dialog, button), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Portal.Dispose()
        If _xvfb IsNot Nothing Then
            ' SIGTERM, so that Xvfb removes its socket and lock file
            Process.Start("kill", CStr(_xvfb.Id)).WaitForExit()
            _xvfb.WaitForExit()
        End If
    End Sub

End Class

Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' The installer's custom action (WebInstaller with its database dialog) on a copy of the portal's site,
''' against the SQL Server stand-in that the portal runs on.
''' </summary>
Public Class InstallerTests
    Implements IClassFixture(Of InstallerSite)

    ''' <summary>
    ''' xUnit shares one InstallerSite, with its portal, web.config and server, among all tests of
    ''' this class, so each test uses databases of its own names.
    ''' </summary>
    Private ReadOnly _site As InstallerSite
    Private ReadOnly OK As Action(Of Form) = Sub(dialog) InstallerSite.Click(dialog, "cmdOK")

    Public Sub New(ByVal site As InstallerSite)
        _site = site
    End Sub

    ''' <summary>
    ''' web.config is read anew on each call; the result is the first group, or "" when the pattern
    ''' does not match.
    ''' </summary>
    Private Function Setting(ByVal pattern As String) As String
        Return Regex.Match(File.ReadAllText(_site.WebConfig), pattern).Groups(1).Value
    End Function

    <Fact>
    Public Sub InstallCreatesTheDatabasesAndWritesWebConfigOnWhichThePortalSignsIn()
        ' No message box may appear: the dialog is filled, then OK is clicked. Image caching "1"
        ' shows up as CacheImages "true".
        Assert.Empty(_site.Install("1", _site.Fill("shop.portal", "shop.recipe", "secret"), OK))

        Dim server As String = _site.Server
        ' The portal connection string must appear both under connectionStrings and as the
        ' appSettings key ConnectionString.
        Assert.Equal("server=" & server & ";database=shop.portal;uid=sa;pwd=secret;", Setting("name=""Portal""[^>]*connectionString=""([^""]*)"""))
        Assert.Equal("server=" & server & ";database=shop.portal;uid=sa;pwd=secret;", Setting("key=""ConnectionString"" value=""([^""]*)"""))
        Assert.Equal("server=" & server & ";database=shop.recipe;uid=sa;pwd=secret;", Setting("name=""Recipe""[^>]*connectionString=""([^""]*)"""))
        Assert.Equal("true", Setting("key=""CacheImages"" value=""([^""]*)"""))
        Assert.Equal(1, _site.Scalar("shop.recipe", "SELECT COUNT(*) FROM sys.tables WHERE name = 'Recipe.Tracking'"))

        ' The portal, restarted on the new web.config, signs in against the new portal database.
        _site.Scalar("shop.portal", "UPDATE Tabs SET TabName = 'Shop' WHERE TabName = 'Home'")
        _site.Portal.Restart()
        Dim b As Browser = Browser.SignIn(_site.Portal, "admin", "admin")
        Assert.Equal({"Shop", "Admin"}, b.Tabs())
    End Sub

    <Fact>
    Public Sub InstallOnTheSameDatabasesAgainOnlyUpdatesThemAndKeepsTheData()
        ' This first install only creates the databases, so its messages are not checked.
        _site.Install("1", _site.Fill("again.portal", "again.recipe", "secret"), OK)
        _site.Scalar("again.portal", "INSERT INTO Users (Name, Password, Email) VALUES ('Cook', '', 'cook')")
        _site.Scalar("again.portal", "UPDATE ModuleDefinitions SET DesktopSrc = 'old.ascx' WHERE FriendlyName = 'Recipe Viewer'")
        _site.Scalar("again.recipe", "INSERT INTO [Recipe.Systems] (SystemId, SystemName) VALUES (NEWID(), 'Kitchen')")
        _site.Scalar("again.recipe", "DROP TABLE [Recipe.Tracking]")

        ' The names differ only in case, and the asserts read the lowercase databases, so this
        ' install must update the same ones.
        Assert.Empty(_site.Install("1", _site.Fill("Again.Portal", "Again.Recipe", "secret"), OK))
        ' The installed user plus Cook, so the update kept the rows it found.
        Assert.Equal(2, _site.Scalar("again.portal", "SELECT COUNT(*) FROM Users"))
        ' The changed DesktopSrc is set back, the new recipe system stays, and the dropped table
        ' is created again.
        Assert.Equal("RecipeModules/RecipeModule.ascx", _site.Scalar("again.portal", "SELECT DesktopSrc FROM ModuleDefinitions WHERE FriendlyName = 'Recipe Viewer'"))
        Assert.Equal("Kitchen", _site.Scalar("again.recipe", "SELECT SystemName FROM [Recipe.Systems]"))
        Assert.Equal(1, _site.Scalar("again.recipe", "SELECT COUNT(*) FROM sys.tables WHERE name = 'Recipe.Tracking'"))
    End Sub

    <Fact>
    Public Sub DialogStaysOpenWithItsMessageOnMissingInputAndCancelKeepsTheConnectionStrings()
        ' (?s) lets the dot match line breaks, so the whole section is captured.
        Dim before As String = Setting("(?s)(<connectionStrings>.*</connectionStrings>)")
        ' Each step acts on the dialog left open by the one before, after that step's message box
        ' has been closed.
        Dim messages As List(Of String) = _site.Install("0",
            Sub(dialog)
                _site.Fill("cancel.portal", "cancel.recipe", "secret")(dialog)
                InstallerSite.Control(dialog, "cmbServers").Text = ""
                OK(dialog)
            End Sub,
            Sub(dialog)
                _site.Fill("cancel.portal", "cancel.recipe", "")(dialog)
                OK(dialog)
            End Sub,
            Sub(dialog) InstallerSite.Click(dialog, "cmdCancel"))

        ' The texts come in the order the boxes appeared: a blank server, then a blank password.
        Assert.Equal({"You must specify a server name.", "You must specify a password."}, messages)
        Assert.Equal(before, Setting("(?s)(<connectionStrings>.*</connectionStrings>)"))
        Assert.Equal("false", Setting("key=""CacheImages"" value=""([^""]*)"""))
        ' Cancelling creates no database; the check runs in master.
        Assert.Equal(0, _site.Scalar("master", "SELECT COUNT(*) FROM sys.databases WHERE name = 'cancel.portal'"))
    End Sub

End Class

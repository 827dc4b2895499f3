Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The portal with two more users (password "pw"): Ann, who posts, and Bob, who holds the role
''' Manager in the unit Store 1.
''' </summary>
Public Class MessageCenterSite
    Inherits PortalSite

    ''' <summary>
    ''' ModuleId is the message module found by its title, Messages. RoleId is read from the single
    ''' OrgRoles row inserted below.
    ''' </summary>
    Public ReadOnly ModuleId As Integer
    Public ReadOnly RoleId As Integer

    Public Sub New()
        ' SHA-256 of the UTF-8 bytes of "pw", written as uppercase hex with BitConverter's dashes
        ' removed. Signing in with "pw" works only if the site stores passwords in this form.
        Dim hash As String = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("pw"))).Replace("-", "")
        ' One org type, one org and one role are inserted, so each INSERT … SELECT from OrgTypes
        ' yields one row. The last insert joins users, orgs and roles but keeps only the user
        ' whose e-mail is 'bob', giving the one user who holds Manager in Store 1.
        Sql("INSERT INTO Users (Name, Password, Email) VALUES ('Ann Poster', '" & hash & "', 'ann'), ('Bob Reader', '" & hash & "', 'bob');" &
            "INSERT INTO OrgTypes (Name, OrgTypeCode, Deleted) VALUES ('Unit', 'Unit', 0);" &
            "INSERT INTO Orgs (OrgTypeID, Name, OrgCode, Deleted) SELECT OrgTypeID, 'Store 1', '101', 0 FROM OrgTypes;" &
            "INSERT INTO OrgRoles (OrgTypeID, Name, RoleCode, Deleted) SELECT OrgTypeID, 'Manager', 'MGR', 0 FROM OrgTypes;" &
            "INSERT INTO UserOrgRoles (UserID, OrgID, OrgRoleID) SELECT u.UserID, o.OrgID, r.OrgRoleID FROM Users u, Orgs o, OrgRoles r WHERE u.Email = 'bob'")
        ModuleId = CInt(Sql("SELECT ModuleID FROM Modules WHERE ModuleTitle = 'Messages'"))
        RoleId = CInt(Sql("SELECT OrgRoleID FROM OrgRoles"))
    End Sub

End Class

''' <summary>
''' The message center on the Home tab, in browser sessions of Ann and Bob: composing in the pop-up,
''' the inbox and outbox, acknowledge, reply, edit, delete, the show dates, the days back and the
''' mailbox setting.
''' </summary>
Public Class MessageCenterTests
    Implements IClassFixture(Of MessageCenterSite)

    Private ReadOnly _site As MessageCenterSite

    Public Sub New(ByVal site As MessageCenterSite)
        _site = site
    End Sub

    Private Function SignIn(ByVal email As String, Optional ByVal password As String = "pw") As Browser
        Return Browser.SignIn(_site, email, password)
    End Function

    ''' <summary>
    ''' The date days from today as the composer shows it.
    ''' </summary>
    Private Shared Function Day(ByVal days As Integer) As String
        ' Today shifted by the given number of days, in invariant month/day/year form. For
        ' example, Day(-1) is yesterday.
        Return Date.Today.AddDays(days).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Posts the message from Ann's compose pop-up, shown till the day till days from today, to the
    ''' role Manager unless noRecipient; returns the composer's message.
    ''' </summary>
    Private Function Compose(ByVal body As String, ByVal response As String, Optional ByVal till As Integer = 14, Optional ByVal noRecipient As Boolean = False) As String
        ' Each call opens a new session for the poster. A first postback adds the role through
        ' btnSelect, and it resends the typed fields so they survive. The second postback presses
        ' btnPost. The result is the text of the element whose id ends in ErrorMessage: "Message
        ' Posted" on success, the error text otherwise, and "" if no such element exists.
        Dim ann As Browser = SignIn("ann")
        Dim url As String = "DesktopDefault.aspx?tabid=1&mid=" & _site.ModuleId & "&msgctrmode=compose"
        Dim fields() As String = {"MessageBody", body, "ResponseOptions", response, "PostFromDate", Day(0), "PostTillDate", Day(till)}
        ann.Get(url)
        If Not noRecipient Then ann.PostBack(url, "", fields.Concat({"Roles", CStr(_site.RoleId), "btnSelect", "Add"}).ToArray())
        ann.PostBack(url, "", fields.Concat({"btnPost", "Post"}).ToArray())
        Return Regex.Match(ann.Page, "ErrorMessage""[^>]*>([^<]*)<").Groups(1).Value
    End Function

    ''' <summary>
    ''' Clicks the link (btnAck, btnReply, btnEdit, btnDelete) in the grid row of the message.
    ''' </summary>
    Private Sub Click(ByVal b As Browser, ByVal body As String, ByVal link As String)
        ' The search starts at the first occurrence of the body text and takes the first grid-row
        ' postback target after it, keeping the prefix up to that row's control. The link's name
        ' is then appended to that prefix. If the body text is absent, IndexOf returns -1 and
        ' Substring throws.
        b.PostBack("DesktopDefault.aspx", "", "__EVENTTARGET", Regex.Match(b.Page.Substring(b.Page.IndexOf(body)), "__doPostBack\(&#39;([^&]*DataGrid\$ctl\d+\$)btn").Groups(1).Value & link)
    End Sub

    ''' <summary>
    ''' The links shown in the grid row of the message.
    ''' </summary>
    Private Shared Function Links(ByVal b As Browser, ByVal body As String) As String()
        Dim row As String = b.Page.Substring(b.Page.IndexOf(body))
        ' The row is cut off at the first </tr> after the centred cell that follows the body text.
        ' The link texts inside it are returned in page order.
        row = row.Substring(0, row.IndexOf("</tr>", row.IndexOf("</td><td align=""center""")))
        Return Regex.Matches(row, ">(Got It|Respond|Edit|Delete)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub RoleHolderRepliesAndThePosterSeesTheReplyInTheOutbox()
        Assert.Equal("Message Posted", Compose("Count the freezer", "reply"))
        Dim bob As Browser = SignIn("bob")
        Assert.Equal({"Respond"}, Links(bob, "Count the freezer"))
        Click(bob, "Count the freezer", "btnReply")
        ' The reply's line break and tags are posted as typed. The poster's view shows the line
        ' break as <br /> and the tags HTML-encoded, with the replier's name beside the text.
        bob.PostBack("DesktopDefault.aspx", "", "ResponseText", "Twelve boxes" & vbCrLf & "<b>behind</b> the door", "btnReply", "Send")
        Dim ann As Browser = SignIn("ann")
        Assert.Matches("Count the freezer<BR><table Class=""RespTable"".*?>Bob Reader</a></td><td>Twelve boxes<br />&lt;b&gt;behind&lt;/b&gt; the door</td>", ann.Page)
        ' The poster sees Edit and Delete on that message instead of Respond.
        Assert.Equal({"Edit", "Delete"}, Links(ann, "Count the freezer"))
    End Sub

    <Fact>
    Public Sub RecipientAcknowledgesAndThePosterSeesWhoRead()
        Compose("Fire drill at noon", "ack")
        Dim bob As Browser = SignIn("bob")
        Assert.Equal({"Got It"}, Links(bob, "Fire drill at noon"))
        Click(bob, "Fire drill at noon", "btnAck")
        ' Once acknowledged, the message shows no links to the recipient. The poster's view lists
        ' the recipient under Read.
        Assert.Empty(Links(bob, "Fire drill at noon"))
        Assert.Matches("Fire drill at noon<BR><table Class=""RespTable"".*?Read:&nbsp;</b> </td><td colspan=""3""><a [^>]*>Bob Reader</a>", SignIn("ann").Page)
    End Sub

    <Fact>
    Public Sub PosterEditsTheBodyAndTheRecipientSeesTheNewText()
        Compose("Truck at six", "replyopt")
        Dim ann As Browser = SignIn("ann")
        Click(ann, "Truck at six", "btnEdit")
        ' The edit box's text starts on a new line, which is why the pattern allows \r?\n before
        ' the old body.
        Assert.Matches(">\r?\nTruck at six</textarea>", ann.Page)
        ann.PostBack("DesktopDefault.aspx", "", "ResponseText", "Truck at seven" & vbCrLf & "at the back door", "btnReply", "Update")
        Dim bob As Browser = SignIn("bob")
        Assert.Contains(">Truck at seven<br />at the back door<BR>", bob.Page)
        Assert.DoesNotContain("Truck at six", bob.Page)
    End Sub

    <Fact>
    Public Sub PosterDeletesTheMessageAndItIsGoneForBoth()
        Compose("Menu change", "")
        Dim ann As Browser = SignIn("ann")
        Click(ann, "Menu change", "btnDelete")
        Assert.DoesNotContain("Menu change", ann.Page)
        Assert.DoesNotContain("Menu change", SignIn("bob").Page)
    End Sub

    <Fact>
    Public Sub MessageWhoseShowTillDateHasPassedNoLongerShows()
        ' A show-till date of yesterday still posts successfully, but the message is hidden from
        ' both the recipient and the poster.
        Assert.Equal("Message Posted", Compose("Old special", "", -1))
        Assert.DoesNotContain("Old special", SignIn("bob").Page)
        Assert.DoesNotContain("Old special", SignIn("ann").Page)
    End Sub

    <Fact>
    Public Sub PostingWithoutRecipientOrTextShowsTheComposersError()
        Assert.Equal("Please add at least one recipient", Compose("To nobody", "", noRecipient:=True))
        ' This post has a recipient but an empty body, so the only error is the missing message
        ' text.
        Assert.Equal("Please provide a message", Compose("", ""))
    End Sub

    <Fact>
    Public Sub DaysBackHidesOlderIncomingMessagesAndTheZoomedViewTakesItsOwn()
        Compose("Inventory last week", "")
        ' The message is dated back 5 days, which is older than the default of 3 days back that
        ' the zoom link carries. Posting DaysBack 7 shows the message again, and so does the
        ' zoomed view with daysback=6, which has no banner. The poster still sees it throughout.
        _site.Sql("UPDATE Messages SET DatePosted = DATEADD(day, -5, GETDATE()) WHERE Body = 'Inventory last week'")
        Dim bob As Browser = SignIn("bob")
        Assert.DoesNotContain("Inventory last week", bob.Page)
        Assert.Contains("popModule(1," & _site.ModuleId & ",&#39;daysback=3&#39;", bob.Page)
        bob.PostBack("DesktopDefault.aspx", "", "DaysBack", "7")
        Assert.Contains("Inventory last week", bob.Page)
        bob.Get("DesktopDefault.aspx?tabid=1&mid=" & _site.ModuleId & "&daysback=6")
        Assert.Contains("Inventory last week", bob.Page)
        Assert.DoesNotContain("class=""Banner""", bob.Page)
        Assert.Contains("Inventory last week", SignIn("ann").Page)
    End Sub

    <Fact>
    Public Sub MailboxSettingShowsReceivedSentOrBoth()
        Compose("Staff meeting", "")
        Try
            ' The mailbox setting is changed for every MailBox row, and the finally block sets it
            ' back to 'both' so the other tests see both boxes. With 'inbox', the poster loses the
            ' sent message. With 'out', the recipient loses it, along with the Days back control.
            _site.Sql("UPDATE ModuleSettings SET SettingValue = 'inbox' WHERE SettingName = 'MailBox'")
            Assert.DoesNotContain("Staff meeting", SignIn("ann").Page)
            Assert.Contains("Staff meeting", SignIn("bob").Page)
            _site.Sql("UPDATE ModuleSettings SET SettingValue = 'out' WHERE SettingName = 'MailBox'")
            Assert.Contains("Staff meeting", SignIn("ann").Page)
            Dim bob As Browser = SignIn("bob")
            Assert.DoesNotContain("Staff meeting", bob.Page)
            Assert.DoesNotContain("Days back", bob.Page)
        Finally
            _site.Sql("UPDATE ModuleSettings SET SettingValue = 'both' WHERE SettingName = 'MailBox'")
        End Try
    End Sub

End Class

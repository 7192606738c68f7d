Imports System.Net
Imports System.Text.RegularExpressions
Imports MySqlConnector

' Tests of the admin site over HTTP, as a browser posts its forms (view state, event target,
' button name). They need the started sites (start.sh; BXCMS_ADMIN_URL, BXCMS_RUN as there).
' Names carry a Guid part, so runs and order don't matter.
Public Class AdminSiteTests
    ''' <summary>
    ''' Builds a name unique to this run by appending the first ten hex digits of a new Guid (format
    ''' "N" has no hyphens): Unique("u") gives "u" plus ten hex digits, eleven characters in all.
    ''' Tests rely on this, not on cleanup, to keep their sites and accounts from clashing.
    ''' </summary>
    Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' Loads the login page first, because Fields and Press resolve control ids against the page
    ''' the browser currently holds; the returned browser is on whatever page the login post lands
    ''' on.
    ''' </summary>
    Shared Function SignIn(uid As String, pwd As String) As Browser
        Dim b As New Browser()
        b.Get("login.aspx")
        Press(b, "btLogin", Fields(b, "account_username", uid, "account_pwd", pwd))
        Return b
    End Function

    ''' <summary>
    ''' Signs in as the built-in admin account; every test that creates sites or accounts starts
    ''' from here.
    ''' </summary>
    Shared Function SignInAdmin() As Browser
        Return SignIn("admin", "admin123")
    End Function

    ''' <summary>Control ids and values, in turns, as the posted names.</summary>
    Shared Function Fields(b As Browser, ParamArray pairs() As String) As Dictionary(Of String, String)
        ' Pairs are read two at a time as id then value, so an odd count throws on pairs(i + 1).
        ' Each id becomes the page's posted name through NameOf_, so the call must follow loading
        ' the page that holds those controls.
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(b.NameOf_(pairs(i))) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Posts with the control as __EVENTTARGET, as a link or an auto-postback control does.
    ''' </summary>
    Shared Sub Click(b As Browser, id As String, Optional fields As Dictionary(Of String, String) = Nothing)
        b.Post(b.NameOf_(id), fields)
    End Sub

    ''' <summary>
    ''' Posts with the button's name and value in the form and an empty event target, as a submit
    ''' button does.
    ''' </summary>
    Shared Sub Press(b As Browser, id As String, Optional fields As Dictionary(Of String, String) = Nothing)
        b.Post(b.NameOf_(id), fields, True)
    End Sub

    ''' <summary>The text of the message area (Messanger control).</summary>
    Shared Function Message(b As Browser) As String
        ' Takes everything between the start tag of the element whose id ends in dvMessangerGlobal
        ' and the first closing div. If there is no match, Groups(1).Value is the empty string, so
        ' Message returns "". Inner tags are stripped and entities decoded, so callers compare
        ' plain text.
        Dim m As Match = Regex.Match(b.Html, "dvMessangerGlobal""[^>]*>(.*?)</div>", RegexOptions.Singleline)
        Return WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", "")).Trim()
    End Function

    ''' <summary>The admin site's folder in the run folder of start.sh.</summary>
    Friend Shared ReadOnly AdminDir As String = IO.Path.Combine(If(Environment.GetEnvironmentVariable("BXCMS_RUN"), "/tmp/bxcms"), "admin") & "/"

    ''' <summary>Writes the admin site's web.config; the site restarts on the change.</summary>
    Shared Sub WriteConfig(text As String)
        ' Overwriting web.config makes the admin site restart. The three-second sleep gives it
        ' time to do so before the next request reaches it.
        IO.File.WriteAllText(AdminDir & "web.config", text)
        Threading.Thread.Sleep(3000)
    End Sub

    ''' <summary>
    ''' Uses the test project's own BXCMS connection string. ExecuteScalar gives the first column of
    ''' the first row, or Nothing when there are no rows. Returning inside Using still closes the
    ''' connection.
    ''' </summary>
    Shared Function Query(text As String) As Object
        Using c As New MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("BXCMS").ConnectionString)
            c.Open()
            Return New MySqlCommand(text, c).ExecuteScalar()
        End Using
    End Function

    Shared Function ServiceUrl(offset As Integer) As String
        Return "http://127.0.0.1:" & (New Uri(Browser.AdminUrl).Port + offset).ToString() & "/"
    End Function

    ''' <summary>
    ''' By default the preview and production URLs point at the admin's own login page, so URL tests
    ''' find them reachable. The query carries the site name, so each site's URLs differ from every
    ''' other's, which the duplicate-URL refusals depend on.
    ''' </summary>
    Shared Function SiteFields(b As Browser, name As String, Optional size As String = "1000", Optional prev As String = Nothing, Optional prod As String = Nothing) As Dictionary(Of String, String)
        Return Fields(b, "site_name", name, "site_url_prev", If(prev, Browser.AdminUrl & "login.aspx?prev=" & name),
                      "site_url_prod", If(prod, Browser.AdminUrl & "login.aspx?prod=" & name),
                      "site_svc_prev", ServiceUrl(1), "site_svc_prod", ServiceUrl(2), "site_max_file_size", size)
    End Function

    ''' <summary>Saves a new site from the dashboard; it stays open in the read-only view.</summary>
    Shared Function SaveNewSite(b As Browser, name As String) As String
        ' Starts from the page the browser holds, which must show lnkNewSite. The message is
        ' returned so callers can assert success or the error.
        Click(b, "lnkNewSite")
        Press(b, "btUpdate", SiteFields(b, name))
        Return Message(b)
    End Function

    ''' <summary>
    ''' The site is chosen by its link text on the dashboard. An unknown name gives an empty target,
    ''' which posts the dashboard back with no event.
    ''' </summary>
    Shared Sub OpenSite(b As Browser, name As String)
        b.Get("default.aspx")
        b.Post(b.LinkTarget(name))
    End Sub

    ''' <summary>Opens a site's edit form from the dashboard.</summary>
    Shared Sub EditSite(b As Browser, name As String)
        ' The "WebSite1$" prefix picks the edit link inside the site's own control rather than any
        ' other link ending in lnkEdit.
        OpenSite(b, name)
        Click(b, "WebSite1$lnkEdit")
    End Sub

    ''' <summary>Adds to the fields the rights on a site of the account form ("0"/"1"; Nothing: none chosen).</summary>
    Shared Sub Rights(b As Browser, f As Dictionary(Of String, String), site As String, pub As String, dep As String, sa As String)
        ' Finds the naming-container prefix of the rights row whose isSite checkbox is followed
        ' directly by the site's name cell; all four controls of that row share it. A value of
        ' Nothing removes the key in Post, so that radio list posts with nothing chosen,
        ' overriding a choice already held in the form.
        Dim row As String = Regex.Match(b.Html, "name=""([^""]*\$)isSite""[^>]*/>" & Regex.Escape(site) & "</td>").Groups(1).Value
        f(row & "isSite") = "on"
        f(row & "isPublisher") = pub
        f(row & "isDeployer") = dep
        f(row & "isSiteAdmin") = sa
    End Sub

    ''' <summary>
    ''' Relies on the rendered radio input putting name, then value, then checked in this order.
    ''' With row as the site's prefix, the test reads as "is this value the chosen one of that
    ''' list".
    ''' </summary>
    Shared Function IsChecked(b As Browser, site As String, list As String, value As String) As Boolean
        Dim row As String = Regex.Match(b.Html, "name=""([^""]*\$)isSite""[^>]*/>" & Regex.Escape(site) & "</td>").Groups(1).Value
        Return b.Html.Contains("name=""" & row & list & """ value=""" & value & """ checked")
    End Function

    ''' <summary>Adds an account (site rights: site name, publisher, deployer, site admin) from the dashboard.</summary>
    Shared Function SaveNewAccount(b As Browser, uid As String, pwd As String, Optional site As String = Nothing, Optional pub As String = "0", Optional dep As String = "0", Optional sa As String = "0") As String
        ' Opens the accounts list and then the new-account form, so the call works from any page
        ' that shows lnkManageAccounts.
        Click(b, "lnkManageAccounts")
        Click(b, "lnkNewAccount")
        Dim f As Dictionary(Of String, String) = Fields(b, "account_uid", uid, "account_pwd", pwd, "repeat_pwd", pwd)
        ' The rights are added after Fields because Rights reads the form's HTML for the site's
        ' row; with no site given, the account gets no site rights.
        If site IsNot Nothing Then Rights(b, f, site, pub, dep, sa)
        Press(b, "btUpdate", f)
        Return Message(b)
    End Function

    Shared Function IsListed(b As Browser, uid As String) As Boolean
        ' Matches the uid only in the cell right after a control named ...$account_id, so a uid
        ' that merely appears elsewhere on the page does not count.
        Return Regex.IsMatch(b.Html, "\$account_id""[^>]*/>" & Regex.Escape(uid) & "</td>")
    End Function

    ''' <summary>Opens an account of the accounts list in the edit form.</summary>
    Shared Sub EditAccount(b As Browser, uid As String)
        ' Needs the accounts list on the page: the row's prefix, taken from its account_id
        ' control, is joined with lnkEdit to make the event target.
        b.Post(Regex.Match(b.Html, "name=""([^""]*\$)account_id""[^>]*/>" & Regex.Escape(uid) & "</td>").Groups(1).Value & "lnkEdit")
    End Sub

    ' ---------------------------------------------------------------- sign-in, sign-out, installation

    <Fact>
    Public Sub SignInAsAdminAndAsOrdinaryAccount()
        ' After a successful login the site redirects to the root, so the path is "/". The
        ' accounts link is present only for an administrator, which the second sign-in then checks
        ' is absent.
        Dim b As Browser = SignInAdmin(), uid As String = Unique("u")
        Assert.Equal("/", b.Url.AbsolutePath)
        Assert.Contains("Welcome, admin", b.Html)
        Assert.Contains("Manage user accounts", b.Html)
        SaveNewAccount(b, uid, "secret1")
        Dim u As Browser = SignIn(uid, "secret1")
        Assert.Equal("/", u.Url.AbsolutePath)
        Assert.Contains("Welcome, " & uid, u.Html)
        Assert.DoesNotContain("Manage user accounts", u.Html)
    End Sub

    <Fact>
    Public Sub SignOutReturnsToLogin()
        ' Fetching the dashboard again after logging out must land on login, showing the session
        ' no longer counts as signed in.
        Dim b As Browser = SignInAdmin()
        Click(b, "lnkLogOut")
        Assert.Equal("/login.aspx", b.Url.AbsolutePath)
        b.Get("default.aspx")
        Assert.Equal("/login.aspx", b.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub SignInRefusesWrongPasswordAndInactiveAccount()
        ' A wrong password and a deactivated account must give the same error message.
        Assert.Contains("Error: Invalid Credentials", SignIn("admin", "wrong").Html)
        Dim b As Browser = SignInAdmin(), uid As String = Unique("u")
        SaveNewAccount(b, uid, "secret1")
        EditAccount(b, uid)
        ' btActive on an active account deactivates it; the later tests show its message.
        Press(b, "btActive")
        Dim u As Browser = SignIn(uid, "secret1")
        Assert.Equal("/login.aspx", u.Url.AbsolutePath)
        Assert.Contains("Error: Invalid Credentials", u.Html)
    End Sub

    ' ---------------------------------------------------------------- dashboard

    <Fact>
    Public Sub DashboardListsTheAccountsSites()
        ' Sites b, a and c are saved out of alphabetical order so the check further down proves
        ' the dashboard sorts by name. none is a second account that gets no site rights.
        Dim b As Browser = SignInAdmin(), s As String = Unique("ds"), uid As String = Unique("u"), none As String = Unique("u")
        SaveNewSite(b, s & "b")
        SaveNewSite(b, s & "a")
        SaveNewSite(b, s & "c")
        EditSite(b, s & "c")
        ' Deactivates site c; the account gets rights on it below, yet must not see it.
        Press(b, "btActive")
        SaveNewAccount(b, uid, "secret1", s & "b")
        EditAccount(b, uid)
        ' An empty dictionary is enough: Post starts from the form's current values, so the
        ' existing rights on b stay as they are, and only c's row is added.
        Dim f As New Dictionary(Of String, String)
        Rights(b, f, s & "c", "0", "0", "0")
        Press(b, "btUpdate", f)
        Dim u As Browser = SignIn(uid, "secret1")
        Assert.NotEqual("", u.LinkTarget(s & "b"))
        Assert.DoesNotContain(s & "a", u.Html)
        Assert.DoesNotContain(s & "c", u.Html)
        b.Get("default.aspx")
        ' The -1 < a check also proves each name was found, since IndexOf gives -1 for a name that
        ' is missing.
        Dim a As Integer = b.Html.IndexOf(">" & s & "a<"), i As Integer = b.Html.IndexOf(">" & s & "b<"), c As Integer = b.Html.IndexOf(">" & s & "c<")
        Assert.True(-1 < a AndAlso a < i AndAlso i < c) ' by name, the inactive one too
        ' A name containing markup must show as encoded text on the dashboard, not as tags.
        SaveNewSite(b, s & "<i>d</i>")
        b.Get("default.aspx")
        Assert.Contains(">" & s & "&lt;i&gt;d&lt;/i&gt;<", b.Html)
        SaveNewAccount(b, none, "secret1")
        Assert.Contains("You have no sites to manage", SignIn(none, "secret1").Html)
    End Sub

    ' ---------------------------------------------------------------- change password

    <Fact>
    Public Sub ChangePassword()
        ' The account is made by admin, and the password is then changed by the account itself in
        ' its own session.
        Dim uid As String = Unique("u")
        SaveNewAccount(SignInAdmin(), uid, "secret1")
        Dim u As Browser = SignIn(uid, "secret1")
        Click(u, "lnkChangePWD")
        Press(u, "btChangePWD", Fields(u, "old_pwd", "secret1", "account_pwd", "secret2", "repeat_pwd", "secret2"))
        Assert.Equal("Success! Password has been changed", Message(u))
        Assert.Contains("Welcome, " & uid, SignIn(uid, "secret2").Html)
    End Sub

    <Fact>
    Public Sub ChangePasswordRefusals()
        Dim u As Browser = SignInAdmin()
        Click(u, "lnkChangePWD")
        ' Each case holds the old password, the new one, the repeat and the expected message.
        ' After an error the form stays on the change-password page, so one open form serves all
        ' the cases in turn.
        For Each c In {({"", "secret2", "secret2", "Please enter old password"}), ({"admin123", "", "", "Please enter password"}),
                       ({"admin123", "abc", "abc", "Password must be at least 6 character long"}),
                       ({"admin123", "secret2", "secret3", "Passwords do not match"}), ({"wrong", "secret2", "secret2", "Old password is incorrect"})}
            Press(u, "btChangePWD", Fields(u, "old_pwd", c(0), "account_pwd", c(1), "repeat_pwd", c(2)))
            Assert.Equal("Error: " & c(3), Message(u))
        Next
    End Sub

    ' ---------------------------------------------------------------- user accounts

    <Fact>
    Public Sub AddAccountWithSiteRights()
        ' The three rights arguments are publisher, deployer and site admin, in that order,
        ' matching Rights and the checks below.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s"), uid As String = Unique("u")
        SaveNewSite(b, s)
        Assert.Equal("Success! Account has been saved.", SaveNewAccount(b, uid, "secret1", s, "1", "0", "1"))
        EditAccount(b, uid)
        Assert.True(IsChecked(b, s, "isPublisher", "1") AndAlso IsChecked(b, s, "isDeployer", "0") AndAlso IsChecked(b, s, "isSiteAdmin", "1"))
        Assert.NotEqual("", SignIn(uid, "secret1").LinkTarget(s))
    End Sub

    <Fact>
    Public Sub EditAccountRights()
        ' The account starts with all three rights set to "0" (the defaults of SaveNewAccount), so
        ' reading back "1" for the deployer proves the edit was saved.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s"), uid As String = Unique("u")
        SaveNewSite(b, s)
        SaveNewAccount(b, uid, "secret1", s)
        EditAccount(b, uid)
        Dim f As New Dictionary(Of String, String)
        Rights(b, f, s, "0", "1", "0")
        Press(b, "btUpdate", f)
        Assert.Equal("Success! Account has been saved.", Message(b))
        EditAccount(b, uid)
        Assert.True(IsChecked(b, s, "isDeployer", "1"))
    End Sub

    <Fact>
    Public Sub ResetAccountPassword()
        Dim b As Browser = SignInAdmin(), uid As String = Unique("u")
        SaveNewAccount(b, uid, "secret1")
        EditAccount(b, uid)
        ' lnkSetPWD makes the password fields appear in the edit form; Fields needs them on the
        ' page before it can name them.
        Click(b, "lnkSetPWD")
        Press(b, "btUpdate", Fields(b, "account_pwd", "secret2", "repeat_pwd", "secret2"))
        Assert.Equal("Success! Account has been saved.", Message(b))
        Assert.Contains("Welcome, " & uid, SignIn(uid, "secret2").Html)
    End Sub

    <Fact>
    Public Sub DeactivateAndActivateAccountWithTheActiveOnlyList()
        Dim b As Browser = SignInAdmin(), uid As String = Unique("u")
        SaveNewAccount(b, uid, "secret1")
        EditAccount(b, uid)
        ' After deactivation the list shows only active accounts by default, so the account must
        ' drop out of it.
        Press(b, "btActive")
        Assert.Equal("Success! Account has been deactivated.", Message(b))
        Assert.False(IsListed(b, uid))
        ' The checkbox posts back on its own, so it is sent as an event target. Nothing removes
        ' its value, as a browser does for an unchecked box, and the list then includes inactive
        ' accounts.
        Click(b, "isShowActiveOnly", New Dictionary(Of String, String) From {{b.NameOf_("isShowActiveOnly"), Nothing}})
        Assert.True(IsListed(b, uid))
        EditAccount(b, uid)
        Press(b, "btActive")
        Assert.Equal("Success! Account has been activated.", Message(b))
        Assert.Contains("Welcome, " & uid, SignIn(uid, "secret1").Html)
    End Sub

    <Fact>
    Public Sub DeleteAccount()
        Dim b As Browser = SignInAdmin(), uid As String = Unique("u")
        SaveNewAccount(b, uid, "secret1")
        EditAccount(b, uid)
        ' The delete button is offered for a new account that has made no changes; the end of
        ' AccountRefusals shows the opposite case.
        Press(b, "btDelete")
        Assert.Equal("Success! Account has been deleted.", Message(b))
        Assert.False(IsListed(b, uid))
        Assert.Contains("Error: Invalid Credentials", SignIn(uid, "secret1").Html)
    End Sub

    <Fact>
    Public Sub AccountRefusals()
        ' uid is not yet taken, so each refusal in the first loop comes from the case's own fault,
        ' not from a duplicate name.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s"), uid As String = Unique("u")
        SaveNewSite(b, s)
        Click(b, "lnkManageAccounts")
        Click(b, "lnkNewAccount")
        ' Each case holds the user name, password, repeat and expected error. The form stays open
        ' after an error, so the cases run one after another on the same form.
        For Each c In {({"", "secret1", "secret1", "Please enter user name"}), ({"a b!", "secret1", "secret1", "User name must be either completely alphanumeric or an email"}),
                       ({uid, "", "", "Please enter password"}), ({uid, "secret1", "secret2", "Passwords do not match"}),
                       ({"admin", "secret1", "secret1", "User name already exists for another account"})}
            Press(b, "btUpdate", Fields(b, "account_uid", c(0), "account_pwd", c(1), "repeat_pwd", c(2)))
            Assert.Equal("Error: " & c(3), Message(b))
        Next
        ' Each case leaves exactly one of publisher, deployer or site admin unanswered (Nothing)
        ' for the checked site, and expects the error that names that option.
        For Each c In {({Nothing, "0", "0", "publisher"}), ({"0", Nothing, "0", "deployer"}), ({"0", "0", Nothing, "site administrator"})}
            Click(b, "lnkManageAccounts") ' a fresh form: a chosen option stays chosen on later postbacks
            Click(b, "lnkNewAccount")
            Dim f As Dictionary(Of String, String) = Fields(b, "account_uid", uid, "account_pwd", "secret1", "repeat_pwd", "secret1")
            Rights(b, f, s, c(0), c(1), c(2))
            Press(b, "btUpdate", f)
            Assert.Equal("Error: Please specify " & c(3) & " option for each checked site", Message(b))
        Next
        ' An account that made changes cannot be deleted: its edit form has no delete button.
        SaveNewAccount(b, uid, "secret1")
        ' The account changes its own password in its own session, which is the change that must
        ' hide the delete button from admin.
        Dim u As Browser = SignIn(uid, "secret1")
        Click(u, "lnkChangePWD")
        Press(u, "btChangePWD", Fields(u, "old_pwd", "secret1", "account_pwd", "secret2", "repeat_pwd", "secret2"))
        ' b was left on the new-account form by the save, so it goes back to the list before
        ' EditAccount looks for the row.
        Click(b, "lnkManageAccounts")
        EditAccount(b, uid)
        Assert.Contains("$btActive", b.Html)
        Assert.DoesNotContain("$btDelete", b.Html)
    End Sub

    ' ---------------------------------------------------------------- web sites

    <Fact>
    Public Sub NewSite()
        ' SaveNewSite leaves the site open in the read-only view, so its cells and link are
        ' checked without navigating away.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        Assert.Equal("Success! Site has been saved.", SaveNewSite(b, s))
        Assert.Contains("<td>" & s & "</td>", b.Html)
        ' The read-only view shows the preview service URL without the trailing slash that
        ' SiteFields posted.
        Assert.Contains("<td>" & ServiceUrl(1).TrimEnd("/"c) & "</td>", b.Html)
        Assert.NotEqual("", b.LinkTarget(s))
    End Sub

    <Fact>
    Public Sub ViewEditAndSaveSite()
        ' "Yes" below is the active flag of a newly saved site.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        OpenSite(b, s)
        Assert.Contains("<td>" & s & "</td>", b.Html)
        Assert.Contains("<td>Yes</td>", b.Html)
        Click(b, "WebSite1$lnkEdit")
        Assert.Contains("value=""" & s & """", b.Html)
        ' The new preview URL is not reachable, so the check shows that saving a site does not
        ' test its URLs; size "2048" is read back from the form afterwards.
        Press(b, "btUpdate", SiteFields(b, s & "x", "2048", "http://127.0.0.1/prev/" & s))
        Assert.Equal("Success! Site has been saved.", Message(b))
        Assert.Contains("<td>" & s & "x</td>", b.Html)
        Assert.Contains("<td>http://127.0.0.1/prev/" & s & "</td>", b.Html)
        Click(b, "WebSite1$lnkEdit")
        Assert.Contains("value=""2048""", b.Html)
    End Sub

    <Fact>
    Public Sub DeactivateAndActivateSite()
        ' A deactivated site loses its Proceed link to the CMS; reactivating brings it back.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        EditSite(b, s)
        Press(b, "btActive")
        Assert.Equal("Success! Site has been deactivated.", Message(b))
        Assert.Contains("<td>No</td>", b.Html)
        Assert.DoesNotContain("$lnkProceed", b.Html)
        Click(b, "WebSite1$lnkEdit")
        Press(b, "btActive")
        Assert.Equal("Success! Site has been activated.", Message(b))
        Assert.Contains("$lnkProceed", b.Html)
    End Sub

    <Fact>
    Public Sub DeleteSite()
        ' The name is checked both in the response to the delete and on a fresh dashboard, so
        ' neither a stale page nor a cached list can hide it.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        EditSite(b, s)
        Press(b, "btDelete")
        Assert.DoesNotContain(s, b.Html)
        b.Get("default.aspx")
        Assert.DoesNotContain(s, b.Html)
    End Sub

    <Fact>
    Public Sub TestSiteUrl()
        ' Each link checks one URL of the open form. The site URL is reported as entered, query
        ' included, while the service URLs are reported without their trailing slash.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        EditSite(b, s)
        Click(b, "lnk_site_url_prev")
        Assert.Equal("Success! URL " & Browser.AdminUrl & "login.aspx?prev=" & s & " is OK", Message(b))
        Click(b, "lnk_site_svc_prev")
        Assert.Equal("Success! URL " & ServiceUrl(1).TrimEnd("/"c) & " is OK", Message(b))
        Click(b, "lnk_site_svc_prod")
        Assert.Equal("Success! URL " & ServiceUrl(2).TrimEnd("/"c) & " is OK", Message(b))
    End Sub

    <Fact>
    Public Sub ProceedToCMS()
        ' No navigation is needed: the saved site is still open, and proceeding replaces the site
        ' control with the CMS control.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        Click(b, "lnkProceed")
        Assert.Contains("$CMS1$lnkClose", b.Html)
        Assert.DoesNotContain("$WebSite1$", b.Html)
    End Sub

    <Fact>
    Public Sub ClearImageStoresOnTheServices()
        ' Each link acts on one service (preview, then production) and reports its own message.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        EditSite(b, s)
        Click(b, "lnk_svc_prev_file")
        Assert.Equal("Success! File cache has been cleared for this site.", Message(b))
        Click(b, "lnk_svc_prod_file")
        Assert.Equal("Success! File cache has been cleared for this site.", Message(b))
    End Sub

    <Fact>
    Public Sub SiteRefusals()
        ' s exists first so the duplicate-name and duplicate-URL cases have something to clash
        ' with; t is a fresh name for the other cases.
        Dim b As Browser = SignInAdmin(), s As String = Unique("s")
        SaveNewSite(b, s)
        Click(b, "lnkNewSite")
        Dim t As String = Unique("s")
        ' Each case holds the name, maximum file size, preview URL, production URL and expected
        ' error. Nothing for a URL falls back to SiteFields' default built from the case's own
        ' name, so only the case that passes s's URL clashes on that URL.
        For Each c In {({"", "1000", Nothing, Nothing, "Please fill out all fields"}),
                       ({t, "abc", Nothing, Nothing, "Invalid max file size value - must be a whole positive number"}),
                       ({t, "0", Nothing, Nothing, "Invalid max file size value - must be a whole positive number"}),
                       ({s, "1000", Nothing, Nothing, "Site name already exists for another site"}),
                       ({t, "1000", Browser.AdminUrl & "login.aspx?prev=" & s, Nothing, "Site preview URL already exists for another site"}),
                       ({t, "1000", Nothing, Browser.AdminUrl & "login.aspx?prod=" & s, "Site production URL already exists for another site"})}
            Press(b, "btUpdate", SiteFields(b, c(0), c(1), c(2), c(3)))
            Assert.Equal("Error: " & c(4), Message(b))
        Next
        ' URL checks read the value typed in the form, so each click posts a changed preview URL
        ' without saving it. Port 1 on the local machine is expected to refuse the connection.
        EditSite(b, s)
        Click(b, "lnk_site_url_prev", Fields(b, "site_url_prev", "http://127.0.0.1:1/"))
        Assert.Equal("Error: URL is inaccessible: http://127.0.0.1:1/", Message(b))
        Click(b, "lnk_site_url_prev", Fields(b, "site_url_prev", "no url"))
        Assert.Equal("Error: URL is invalid: no url", Message(b))
        ' The new site has no containers, so the content-cache link reports that instead of
        ' clearing anything.
        Click(b, "lnk_svc_prev_content")
        Assert.Equal("Error: No content containers are currently set up for this site.", Message(b))
    End Sub
End Class

' The tests that make the admin site restart (by writing its web.config). They run before all
' others (RestartsFirst): under Mono, the admin process can crash when it restarts after svcms has
' served a call.
<Collection("Admin restarts")>
Public Class AdminRestartTests
    ''' <summary>
    ''' Removes only the BXCMS connection string element from the admin site's config and restarts
    ''' it. Finally restores the original even when an assertion fails, so later tests find a
    ''' working site.
    ''' </summary>
    <Fact>
    Public Sub MissingConnectionStringShowsErrorPage()
        Dim original As String = IO.File.ReadAllText(AdminSiteTests.AdminDir & "web.config")
        Dim b As New Browser()
        Try
            AdminSiteTests.WriteConfig(Regex.Replace(original, "<add name=""BXCMS""[^>]*/>", ""))
            b.Get("login.aspx")
            Assert.Equal("/ErrorPage.aspx", b.Url.AbsolutePath)
            Assert.Contains("<p>The BXCMS connection string is missing in web.config</p>", b.Html)
        Finally
            AdminSiteTests.WriteConfig(original)
        End Try
        ' The error page must show the error text from the query string HTML-encoded, not as
        ' markup.
        b.Get("ErrorPage.aspx?error=" & Uri.EscapeDataString("<b>x</b>"))
        Assert.Contains("<p>&lt;b&gt;x&lt;/b&gt;</p>", b.Html)
        ' Login is reachable again, showing the restored config took effect after the restart.
        b.Get("login.aspx")
        Assert.Equal("/login.aspx", b.Url.AbsolutePath)
    End Sub


    ''' <summary>
    ''' Emptying sitesettings and rewriting the unchanged config restarts the site. Signing in then
    ''' loads it for the first time again, and that must record its physical path for the root
    ''' application. The expected value includes AdminDir's trailing slash.
    ''' </summary>
    <Fact>
    Public Sub DashboardRecordsSiteSettingsOnFirstLoad()
        AdminSiteTests.Query("DELETE FROM sitesettings")
        AdminSiteTests.WriteConfig(IO.File.ReadAllText(AdminSiteTests.AdminDir & "web.config"))
        AdminSiteTests.SignInAdmin()
        Assert.Equal(AdminSiteTests.AdminDir, AdminSiteTests.Query("SELECT physical_path FROM sitesettings WHERE app_path = '/'"))
    End Sub
End Class

''' <summary>
''' Orders test collections so the restart tests run before every other collection.
''' </summary>
Public Class RestartsFirst
    Implements ITestCollectionOrderer

    ''' <summary>
    ''' OrderBy is stable, so "Admin restarts" gets key 0 and comes first, while every other
    ''' collection, all with key 1, keeps the order it was given in.
    ''' </summary>
    Public Function OrderTestCollections(collections As IEnumerable(Of Abstractions.ITestCollection)) As IEnumerable(Of Abstractions.ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) If(c.DisplayName = "Admin restarts", 0, 1))
    End Function
End Class

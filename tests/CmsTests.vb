Imports System.Net
Imports System.Text.RegularExpressions
Imports BXMCSDBLayer
Imports Tests.AdminSiteTests

' Tests of the CMS screens of the admin site (Controls/CMS.ascx with ActionHistory and ftbc inside,
' ftb.imagegallery.aspx) over HTTP, as a browser posts them; they need the started sites (start.sh).
' Each test makes its own site from the dashboard and opens the CMS on it. They run alone (no other
' class at the same time): another class restarts the admin site on purpose.
<CollectionDefinition("CMS screens", DisableParallelization:=True)>
Public Class CmsScreens
End Class

''' <summary>
''' Joining this collection keeps these tests from running alongside any other collection, as its
''' definition disables parallel runs.
''' </summary>
<Collection("CMS screens")>
Public Class CmsTests
    ''' <summary>
    ''' Upload data for the gallery tests. The gallery refuses these same bytes when they are named
    ''' a.txt, so its type check goes by the file name's extension.
    ''' </summary>
    Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg==")

    ''' <summary>
    ''' Matches a submit input whose name ends with $id and whose value starts with text. The empty
    ''' default matches any caption, so HasButton(b, "btDeploy") asks only whether the button is
    ''' rendered.
    ''' </summary>
    Shared Function HasButton(b As Browser, id As String, Optional text As String = "") As Boolean
        Return Regex.IsMatch(b.Html, "type=""submit"" name=""[^""]*\$" & id & """ value=""" & text)
    End Function

    ''' <summary>The html of the list row that has a cell with this text.</summary>
    Shared Function Row(b As Browser, cell As String) As String
        ' Takes the first list row, up to its first closing tr, that has a cell whose whole text
        ' is the given string. Returns "" when no row has it, which the callers assert on or pass
        ' on to Cells.
        For Each m As Match In Regex.Matches(b.Html, "<tr[^>]*rowItem.*?</tr>", RegexOptions.Singleline)
            If Regex.IsMatch(m.Value, ">" & Regex.Escape(cell) & "</td>") Then Return m.Value
        Next
        Return ""
    End Function

    ''' <summary>The texts of the cells of that row.</summary>
    Shared Function Cells(b As Browser, cell As String) As String()
        ' Only bare <td> cells are collected, stripped of inner tags and trimmed. In container
        ' rows index 0 is the id, 2 the relative URL and 3 the active flag. In item rows 2 is
        ' default, 3 and 4 are published and deployed, and 5 is the expiry date.
        Return Regex.Matches(Row(b, cell), "<td>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match)().
            Select(Function(m) Regex.Replace(m.Groups(1).Value, "<[^>]+>", "").Trim()).ToArray()
    End Function

    Shared Sub ClickInRow(b As Browser, cell As String, id As String)
        ' The target is the __doPostBack argument in that row ending with $id; asserting it is not
        ' empty makes a missing row or link fail here rather than in a later post.
        Dim target As String = Regex.Match(Row(b, cell), "__doPostBack\(&#39;([^&]*\$" & id & ")&#39;").Groups(1).Value
        Assert.NotEqual("", target)
        b.Post(target)
    End Sub

    ''' <summary>Saves a new site from the dashboard (preview and production pages: the admin's login page, or none).</summary>
    Shared Function NewSite(b As Browser, Optional isProdDown As Boolean = False, Optional size As String = "100000") As String
        ' The name doubles as the query of the preview and production URLs, making them unique to
        ' the site. With isProdDown the production URL uses port 1, so checks of the production
        ' page fail, which gives the warning tested on containers.
        Dim name As String = Unique("cms"), port As Integer = New Uri(Browser.AdminUrl).Port
        b.Get("default.aspx")
        Click(b, "lnkNewSite")
        Press(b, "btUpdate", Fields(b, "site_name", name, "site_url_prev", Browser.AdminUrl & "login.aspx?prev=" & name,
            "site_url_prod", If(isProdDown, "http://127.0.0.1:1/" & name, Browser.AdminUrl & "login.aspx?prod=" & name), "site_svc_prev", "http://127.0.0.1:" & (port + 1) & "/",
            "site_svc_prod", "http://127.0.0.1:" & (port + 2) & "/", "site_max_file_size", size))
        Assert.Contains("Site has been saved", Message(b))
        Return name
    End Function

    ''' <summary>Dashboard: the site in the list, then "proceed" in the web site control.</summary>
    Shared Sub OpenCms(b As Browser, site As String)
        ' Starts from the dashboard, so the call works from any page the browser holds; the header
        ' check proves the CMS opened on this very site.
        b.Get("default.aspx")
        b.Post(b.LinkTarget(site))
        Click(b, "lnkProceed")
        Assert.Contains("Content management: " & site, b.Html)
    End Sub

    Shared Function NewBox(b As Browser, name As String, Optional url As String = "/") As String
        ' Returns the message so tests can assert either success or a validation error.
        Click(b, "lnkNewBox")
        Press(b, "btUpdateBox", Fields(b, "box_name", name, "box_relative_url", url))
        Return Message(b)
    End Function

    ''' <summary>A new site opened in the CMS, with one container opened on its items.</summary>
    Shared Function OpenNewBox(Optional size As String = "100000") As Browser
        ' Saves a new site and opens its CMS; the one container "Box" is then selected, so the
        ' browser ends on that container's item list.
        Dim b As Browser = SignInAdmin()
        OpenCms(b, NewSite(b, False, size))
        NewBox(b, "Box")
        ClickInRow(b, "Box", "lnkSelectBox")
        Return b
    End Function

    ''' <summary>Saves a new item; it stays open in the editor.</summary>
    Shared Function NewItem(b As Browser, desc As String, Optional text As String = "<p>text</p>") As String
        ' lnkNewContent is shown only when no item is open in the editor, so an open item is
        ' closed first. The field ftb is the editor's text.
        If b.Html.Contains("$lnkCloseContent") Then Click(b, "lnkCloseContent")
        Click(b, "lnkNewContent")
        Press(b, "btUpdate", Fields(b, "content_desc", desc, "ftb", text))
        Return Message(b)
    End Function

    Shared Sub ReopenItem(b As Browser, desc As String)
        ' Closing the editor and opening the item again makes the page show what was saved, not
        ' what was just posted.
        Click(b, "lnkCloseContent")
        ClickInRow(b, desc, "lnkEditContent")
    End Sub

    ''' <summary>From the editor's header: published, deployed, default.</summary>
    Shared Function ItemStatus(b As Browser) As String
        ' For "published to preview - Yes; deployed - No." followed by "Default content" the
        ' result is "Yes No default"; without that phrase it is "Yes No".
        Dim m As Match = Regex.Match(b.Html, "Status: published to preview - (\w+); deployed - (\w+)\. (Default content)?")
        Return m.Groups(1).Value & " " & m.Groups(2).Value & If(m.Groups(3).Success, " default", "")
    End Function

    Shared Sub BackToContainers(b As Browser)
        ' The container list is reachable only once the editor is closed, so this works both with
        ' and without an item open.
        If b.Html.Contains("$lnkCloseContent") Then Click(b, "lnkCloseContent")
        Click(b, "lnkCloseContainerList")
    End Sub

    Shared Sub OpenCalendar(b As Browser)
        ' FormValues skips image inputs, so the click is sent by hand as name.x and name.y, the
        ' coordinates a browser sends for a click on an image button. The empty event target makes
        ' the page treat it as a button click.
        Dim img As String = b.NameOf_("imgCalendar")
        b.Post("", New Dictionary(Of String, String) From {{img & ".x", "3"}, {img & ".y", "3"}})
    End Sub

    Shared Function Field(b As Browser, id As String) As String
        ' The value of the input whose name ends with $id, entity-decoded; "" when there is no
        ' such input or it has no value.
        Dim tag As String = Regex.Match(b.Html, "<input[^>]*name=""[^""]*\$" & id & """[^>]*>").Value
        Return WebUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
    End Function

    Shared Function Items(box_id As Integer) As List(Of sp_content_selectResult)
        Dim err As String = ""
        Return PI.GetContent(Nothing, box_id, err)
    End Function

    ''' <summary>The image gallery popup of the open editor, in a second window of the same session.</summary>
    Shared Function Gallery(b As Browser) As Browser
        Dim url As String = WebUtility.HtmlDecode(Regex.Match(b.Html, "window\.open\(&#39;(.*?)&#39;,").Groups(1).Value).Replace("\u0026", "&")
        ' Sharing the cookies puts the gallery in the same session as the editor that opened it.
        Dim g As New Browser(b.Cookies)
        ' The leading slash is trimmed so the address resolves under AdminUrl's path instead of
        ' the server root.
        g.Get(url.TrimStart("/"c))
        Return g
    End Function

    Shared Function Upload(g As Browser, name As String, data As Byte()) As String
        g.Upload(g.NameOf_("upload"), g.NameOf_("file"), name, data)
        ' Tags are replaced with spaces rather than removed, so the message text can be matched as
        ' words.
        Return Regex.Replace(g.Html, "<[^>]+>", " ")
    End Function

    Shared Function Status(url As String) As HttpStatusCode
        ' A fresh client with no cookies, so the file must be served without the signed-in
        ' session.
        Using c As New Http.HttpClient()
            Return c.GetAsync(New Uri(New Uri(Browser.AdminUrl), url)).Result.StatusCode
        End Using
    End Function

    Shared Function CalendarDay(days As Integer) As String
        ' The calendar's day argument is the count of days from the base date the code subtracts.
        ' If today plus days falls ten days after that base, the argument is "10".
        Return (Date.Today.AddDays(days) - New Date(2000, 1, 1)).Days.ToString()
    End Function

    ' ---------------------------------------------------------------- containers

    <Fact>
    Public Sub ContainersAreListedAddedEditedAndReloaded()
        Dim b As Browser = SignInAdmin()
        ' Production is down, so saving a container warns about the production URL, while the
        ' preview URL and the services raise no warning.
        OpenCms(b, NewSite(b, True))
        Assert.Contains("No content containers found for selected site", b.Html)
        Dim msg As String = NewBox(b, "Box A")
        Assert.Contains("Content container has been saved. Warning! Production URL is inaccessible for this container.", msg)
        Assert.DoesNotContain("Preview URL", msg)
        Assert.DoesNotContain("Service for", msg)
        ' After the id cell come the name, URL, active flag, three counts and the creator; the new
        ' container has counts of zero and admin as its creator.
        Assert.Equal({"Box A", "/", "Yes", "0", "0", "0", "admin"}, Cells(b, "Box A").Skip(1).Take(7))
        ClickInRow(b, "Box A", "lnkEdit")
        Assert.Equal("Box A", Field(b, "box_name"))
        Press(b, "btUpdateBox", Fields(b, "box_name", "Box B", "box_relative_url", "/b.aspx"))
        Assert.Equal("/b.aspx", Cells(b, "Box B")(2))
        ' Reloading refetches the list, and the count of one shows the edit renamed the container
        ' instead of adding another.
        Click(b, "lnkReloadBoxes")
        Assert.Contains("Most recent data for container list has been obtained.", Message(b))
        Assert.Contains("Content containers: 1", b.Html)
    End Sub

    <Fact>
    Public Sub MarkupInNamesIsShownAsText()
        Dim b As Browser = SignInAdmin()
        OpenCms(b, NewSite(b))
        ' The name holds markup and the URL an apostrophe; rows are looked up by the encoded name
        ' because that is how the page renders it.
        NewBox(b, "<b>Box</b>", "/a'b.aspx")
        Assert.Equal({"<b>Box</b>", "/a'b.aspx"}, Cells(b, "&lt;b&gt;Box&lt;/b&gt;").Skip(1).Take(2).Select(AddressOf WebUtility.HtmlDecode))
        ClickInRow(b, "&lt;b&gt;Box&lt;/b&gt;", "lnkEdit")
        Assert.Contains("Editing container box ID", b.Html)
        Assert.DoesNotContain("<b>Box</b>", b.Html)
        Click(b, "lnkCloseCointentBox")
        ClickInRow(b, "&lt;b&gt;Box&lt;/b&gt;", "lnkSelectBox")
        NewItem(b, "<i>item</i>")
        ' In the editor's link to the preview page the apostrophe is encoded as &#39;, so the raw
        ' URL must not appear anywhere.
        Assert.Contains("/a&#39;b.aspx'>Content's container on preview site", b.Html)
        Assert.DoesNotContain("/a'b.aspx", b.Html)
        Click(b, "lnkCloseContent")
        Assert.Contains(">&lt;i&gt;item&lt;/i&gt;</td>", b.Html)
    End Sub

    <Fact>
    Public Sub ContainerNeedsNameAndUrlStartingWithSlash()
        Dim b As Browser = SignInAdmin()
        OpenCms(b, NewSite(b))
        ' The empty name fails the required-fields check before the URL rule is reached; the
        ' second press then breaks only the rule that the URL starts with a slash.
        Assert.Equal("Error: Please fill out all fields marked by asterisk", NewBox(b, "", "/"))
        Press(b, "btUpdateBox", Fields(b, "box_name", "Box", "box_relative_url", "page.aspx"))
        Assert.Equal("Error: Relative URL for container must always start with slash (""/"")", Message(b))
        ' Closing the form after the errors shows no container was created by them.
        Click(b, "lnkCloseCointentBox")
        Assert.Contains("No content containers found", b.Html)
    End Sub

    <Fact>
    Public Sub ContainerDuplicateNameRefused()
        Dim b As Browser = OpenNewBox()
        ' Goes back from the item list to the container list, where lnkNewBox is shown.
        Click(b, "lnkCloseContainerList")
        Assert.Equal("Error: Container content name already exists for another container", NewBox(b, "Box", "/other"))
    End Sub

    <Fact>
    Public Sub DeactivatedContainerItemsLosePublishedDeployedAndDefault()
        ' The new container is active. The item is then given other states straight through the
        ' data layer and the container list reloaded, so the edit form shows its warning about
        ' items.
        Dim b As Browser = OpenNewBox(), err As String = ""
        NewItem(b, "one")
        BackToContainers(b)
        ' The container is new and holds only the item just saved, so the first entry is that
        ' item.
        Dim box As Integer = CInt(Cells(b, "Box")(0)), id As Integer = Items(box)(0).content_id
        For Each action As Integer In {6, 10, 8}
            Assert.NotNull(PI.ChangeContentStatus(id, action, "admin", err))
        Next
        Click(b, "lnkReloadBoxes")
        ClickInRow(b, "Box", "lnkEdit")
        Assert.Contains("all associated content items will be un-published, un-deployed and lose default status", b.Html)
        Press(b, "btActivateBox")
        Assert.Contains("Container has been deactivated.", Message(b))
        ' Index 3 is the active flag; an inactive container loses its link to open its items.
        Assert.Equal("No", Cells(b, "Box")(3))
        Assert.DoesNotContain("lnkSelectBox", Row(b, "Box"))
        Dim item As sp_content_selectResult = Items(box)(0)
        ' Deactivation must have cleared all three flags on the item.
        Assert.False(item.isPublished OrElse item.isDeployed OrElse item.isDefault)
        ClickInRow(b, "Box", "lnkEdit")
        Press(b, "btActivateBox")
        Assert.Contains("Container has been activated.", Message(b))
        Assert.Equal("Yes", Cells(b, "Box")(3))
    End Sub

    <Fact>
    Public Sub OnlyAnEmptyContainerCanBeDeleted()
        ' "Box" holds an item and "Empty" holds none; only the empty one offers a delete button.
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        BackToContainers(b)
        NewBox(b, "Empty")
        ClickInRow(b, "Box", "lnkEdit")
        Assert.False(HasButton(b, "btDeleteBox"))
        Click(b, "lnkCloseCointentBox")
        ClickInRow(b, "Empty", "lnkEdit")
        Press(b, "btDeleteBox")
        Assert.Contains("Container has been deleted", Message(b))
        ' The empty row string shows that no list row has the name any more.
        Assert.Equal("", Row(b, "Empty"))
        Assert.Contains("Content containers: 1", b.Html)
    End Sub

    ' ---------------------------------------------------------------- content items

    <Fact>
    Public Sub ContentItemsAreAddedEditedReplicatedAndDeleted()
        ' The item's id is read from the editor header so the replicated copy can be told apart
        ' from it.
        Dim b As Browser = OpenNewBox()
        Assert.Contains("No content items found for selected container", b.Html)
        Assert.Equal("Success! Content has been saved.", NewItem(b, "one", "<p>first</p>"))
        Dim id As String = Regex.Match(b.Html, "Editing content item ID=(\d+)").Groups(1).Value
        Press(b, "btUpdate", Fields(b, "ftb", "<p>changed</p>"))
        ReopenItem(b, "one")
        Assert.Contains("&lt;p&gt;changed&lt;/p&gt;</textarea>", b.Html)
        ' Replicating opens the copy in the editor under a new id; the delete that follows removes
        ' the copy, not the original.
        Click(b, "lnkReplicate")
        Assert.Contains("Original content ID " & id & " has been replicated", Message(b))
        Dim copy As String = Regex.Match(b.Html, "Editing content item ID=(\d+)").Groups(1).Value
        Assert.NotEqual(id, copy)
        Press(b, "btDelete")
        Assert.Contains("Content item has been deleted.", Message(b))
        Click(b, "lnkReloadContentItems")
        Assert.Contains("Most recent data for container ID=", Message(b))
        Assert.Contains("Content items: 1", b.Html)
        ' The surviving row is the original: its first cell is the id read before replicating.
        Assert.Equal(id, Cells(b, "one")(0))
    End Sub

    <Fact>
    Public Sub PreviewAndProductionCachesCleared()
        ' Each link clears the cache of one service and reports which one.
        Dim b As Browser = OpenNewBox()
        Click(b, "lnkClearPreviewCache")
        Assert.Equal("Success! Preview service cache has been cleared.", Message(b))
        Click(b, "lnkClearProductionCache")
        Assert.Equal("Success! Production service cache has been cleared.", Message(b))
    End Sub

    <Fact>
    Public Sub EmptyContentTextRefused()
        Dim b As Browser = OpenNewBox()
        ' Text made only of spaces, a non-breaking space and a line break counts as empty, and the
        ' form stays on adding a new item.
        Assert.Equal("Error: Please enter content text", NewItem(b, "one", " &nbsp;<br />"))
        Assert.Contains("Adding new content item", b.Html)
    End Sub

    <Fact>
    Public Sub PublishAndUnpublishWithDeleteHiddenWhilePublished()
        ' btPublish toggles: the first press publishes, the second un-publishes. Delete is offered
        ' only while the item is not published.
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Assert.True(HasButton(b, "btDelete"))
        Press(b, "btPublish")
        Assert.Equal("Success! Content has been saved. Content has been published to preview site.", Message(b))
        Assert.False(HasButton(b, "btDelete"))
        Assert.Equal("Yes No", ItemStatus(b))
        Press(b, "btPublish")
        Assert.Contains("Content has been un-published from preview site.", Message(b))
        Assert.True(HasButton(b, "btDelete"))
        Assert.Equal("No No", ItemStatus(b))
    End Sub

    <Fact>
    Public Sub DeployAndUndeployWithDeleteHiddenWhileDeployed()
        ' Deploy is offered only once the item is published. While deployed, both publish and
        ' delete are hidden, and btDeploy's caption turns to un-deploy.
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Assert.False(HasButton(b, "btDeploy"))
        Press(b, "btPublish")
        Press(b, "btDeploy")
        Assert.Equal("Success! Content has been saved. Content has been deployed to production site.", Message(b))
        Assert.True(HasButton(b, "btDeploy", "save and un-deploy"))
        Assert.False(HasButton(b, "btPublish") OrElse HasButton(b, "btDelete"))
        Assert.Equal("Yes Yes", ItemStatus(b))
        Press(b, "btDeploy")
        Assert.Contains("Content has been un-deployed from production site.", Message(b))
        Assert.Equal("Yes No", ItemStatus(b))
    End Sub

    <Fact>
    Public Sub OneDefaultItemPerContainer()
        ' A second item becoming default takes that status from the first, so each container keeps
        ' at most one default item.
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Press(b, "btDefault")
        Assert.Contains("Default status has been applied to this item.", Message(b))
        NewItem(b, "two")
        Assert.Contains("Another item is default for this container", b.Html)
        Press(b, "btDefault")
        Assert.Equal("No No default", ItemStatus(b))
        Assert.True(HasButton(b, "btDefault", "save and un-default"))
        Click(b, "lnkCloseContent")
        ' Index 2 of an item row is its default flag: after the switch, "two" shows Yes and "one"
        ' shows No.
        Assert.Equal({"Yes", "No"}, {Cells(b, "two")(2), Cells(b, "one")(2)})
        ClickInRow(b, "two", "lnkEditContent")
        Press(b, "btDefault")
        Assert.Contains("Default status has been removed for this item.", Message(b))
        Assert.Equal("No No", ItemStatus(b))
    End Sub

    <Fact>
    Public Sub ExpiryByCalendarHourAndMinuteThenCleared()
        ' The day is chosen in two postbacks: the image button opens the calendar, then the
        ' calendar's day is sent as its event argument. Hour and minute come from two auto-posting
        ' lists, sent as event targets.
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Dim day As Date = Date.Today.AddDays(2)
        OpenCalendar(b)
        b.Post(b.NameOf_("imgCalendar").Replace("imgCalendar", "cal"), argument:=CalendarDay(2))
        Assert.Equal(day.ToString("yyyy-MM-dd") & " 00:00:00", Field(b, "expire_dt"))
        b.Post(b.NameOf_("lbHours"), Fields(b, "lbHours", "13"))
        b.Post(b.NameOf_("lbMinues"), Fields(b, "lbMinues", "30"))
        Assert.Equal(day.ToString("yyyy-MM-dd") & " 13:30:00", Field(b, "expire_dt"))
        Press(b, "btUpdate")
        Click(b, "lnkCloseContent")
        ' The list shows the expiry date in month/day/year form, built here with the invariant
        ' culture so the expected string does not depend on the test machine.
        Assert.Equal(day.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), Cells(b, "one")(5))
        ClickInRow(b, "one", "lnkEditContent")
        Assert.Equal(day.ToString("yyyy-MM-dd") & " 13:30:00", Field(b, "expire_dt"))
        ' Clearing empties the field, and saving then removes the date from the list as well.
        Click(b, "lnkClearExpiration")
        Assert.Equal("", Field(b, "expire_dt"))
        Press(b, "btUpdate")
        Click(b, "lnkCloseContent")
        Assert.Equal("", Cells(b, "one")(5))
    End Sub

    <Fact>
    Public Sub ExpiryOnAPastDayRefused()
        Dim b As Browser = OpenNewBox()
        Click(b, "lnkNewContent")
        OpenCalendar(b)
        ' CalendarDay(0) picks today, which the editor refuses and leaves without an expiry.
        b.Post(b.NameOf_("imgCalendar").Replace("imgCalendar", "cal"), argument:=CalendarDay(0))
        Assert.Equal("Error: Today's date is unavailable for scheduling. Chose a later date.", Message(b))
        Assert.Equal("", Field(b, "expire_dt"))
    End Sub

    <Fact>
    Public Sub ButtonsFollowTheAccountsRights()
        ' Two accounts are made through the data layer with rights on this site only; site_id is
        ' looked up by the unique name.
        Dim b As Browser = SignInAdmin(), site As String = NewSite(b), err As String = "", pwd As String = "secret1"
        Dim site_id As Integer = PI.GetSite(Nothing, Nothing, Nothing, err).First(Function(s) s.site_name = site).site_id
        Dim publisher As String = Unique("p"), deployer As String = Unique("d")
        ' Each entry is a uid followed by three caret-separated flags. Unique names hold no caret,
        ' so Split gives the whole uid and Substring keeps the flags: the publisher gets site_str
        ' = site_id & "^1^0^0".
        For Each a In {publisher & "^1^0^0", deployer & "^0^1^1"}
            Dim uid As String = a.Split("^"c)(0)
            Assert.NotNull(PI.UpdateAccount(Nothing, New BXCMSObjectUtility.AccountUpdate With {.account_uid = uid, .account_pwd = pwd,
                .isAdmin = False, .site_str = site_id & a.Substring(uid.Length), .modUser = "admin"}, err))
        Next
        OpenCms(b, site)
        NewBox(b, "Box") ' saving a container renews the admin site's list of sites and rights
        Dim p As Browser = SignIn(publisher, pwd)
        OpenCms(p, site)
        ' The publisher's row has no edit link for the container, while the deployer's has one.
        Assert.DoesNotContain("$lnkEdit", Row(p, "Box"))
        ClickInRow(p, "Box", "lnkSelectBox")
        NewItem(p, "one")
        Press(p, "btPublish")
        ' After publishing, the publisher can un-publish and save but is offered no deploy button;
        ' the deployer is offered deploy but neither publish nor save.
        Assert.True(HasButton(p, "btPublish", "save and un-publish") AndAlso HasButton(p, "btUpdate"))
        Assert.False(HasButton(p, "btDeploy"))
        Dim d As Browser = SignIn(deployer, pwd)
        OpenCms(d, site)
        Assert.Contains("$lnkEdit", Row(d, "Box"))
        ClickInRow(d, "Box", "lnkSelectBox")
        ClickInRow(d, "one", "lnkEditContent")
        Assert.True(HasButton(d, "btDeploy", "save and deploy"))
        Assert.False(HasButton(d, "btPublish") OrElse HasButton(d, "btUpdate"))
    End Sub

    ' ---------------------------------------------------------------- action history

    <Fact>
    Public Sub ActionHistoryOfAContainerAndOfAnItem()
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Press(b, "btUpdate")
        Click(b, "lnkShow")
        Dim id As String = Regex.Match(b.Html, "Editing content item ID=(\d+)").Groups(1).Value
        ' Whitespace is collapsed because the pattern has no Singleline option and .* would not
        ' cross line breaks. "Updated" must appear before "Created", so newer actions come first.
        Assert.Matches("Action history for Content Item ID=" & id & " .*>Updated</td>.*>Created</td>", Regex.Replace(b.Html, "\s+", " "))
        Click(b, "ActionHistory1$lnkClose")
        Assert.DoesNotContain("Action history for", b.Html)
        BackToContainers(b)
        ClickInRow(b, "Box", "lnkEdit")
        Click(b, "lnkShow")
        Assert.Matches("Action history for Container ID=\d+ .*>Created</td>", Regex.Replace(b.Html, "\s+", " "))
    End Sub

    ' ---------------------------------------------------------------- images

    <Fact>
    Public Sub ImageUploadedInsertedAndShownInTheSavedText()
        Dim b As Browser = OpenNewBox()
        NewItem(b, "one")
        Dim g As Browser = Gallery(b)
        ' The upload is named Photo.PNG, but the stored and inserted name is photo.png.
        Assert.Contains("Uploaded photo.png.", Upload(g, "Photo.PNG", Png))
        Dim src As String = Regex.Match(g.Html, "ftbInsert\(&#39;([^&]*photo\.png)&#39;").Groups(1).Value
        ' Files of a saved item go under two numeric folders below BXCMS_ContentFolder.
        Assert.Matches("^/BXCMS_ContentFolder/\d+/\d+/photo\.png$", src)
        Press(b, "btUpdate", Fields(b, "ftb", "<p>text</p><img src=""" & src & """ />"))
        ReopenItem(b, "one")
        Assert.Contains("&lt;img src=&quot;" & src & "&quot; /&gt;</textarea>", b.Html)
        Assert.Equal(HttpStatusCode.OK, Status(src))
        ' The file is served both under the inserted address and under its all-lowercase form.
        Assert.Equal(HttpStatusCode.OK, Status(src.ToLowerInvariant()))
    End Sub

    <Fact>
    Public Sub GalleryRefusesOtherTypesAndLargerFiles()
        ' The site's maximum file size is 100. New Byte(200) {} has 201 bytes because VB gives the
        ' upper bound, so it is refused for size.
        Dim b As Browser = OpenNewBox(size:="100")
        NewItem(b, "one")
        Dim g As Browser = Gallery(b)
        Assert.Contains("Refused: the file is larger than 100 bytes.", Upload(g, "big.png", New Byte(200) {}))
        Assert.Contains("Refused: only these file types are accepted: gif,jpg,jpeg,png,bmp.", Upload(g, "a.txt", Png))
        ' No refused file was offered for insertion into the editor.
        Assert.DoesNotContain("ftbInsert(&#39;/", g.Html)
    End Sub

    <Fact>
    Public Sub FilesOfANewItemMoveToItsFolderOnFirstSave()
        Dim b As Browser = OpenNewBox()
        ' The item is not yet saved, so it has no id: its upload goes to a folder named after the
        ' account instead.
        Click(b, "lnkNewContent")
        Dim g As Browser = Gallery(b)
        Upload(g, "a.png", Png)
        Dim src As String = Regex.Match(g.Html, "ftbInsert\(&#39;([^&]*a\.png)&#39;").Groups(1).Value
        Assert.Matches("^/BXCMS_ContentFolder/(\d+)/admin/a\.png$", src)
        Press(b, "btUpdate", Fields(b, "content_desc", "one", "ftb", "<p>text</p>"))
        Assert.Equal("Success! Content has been saved.", Message(b))
        Dim id As String = Regex.Match(b.Html, "Editing content item ID=(\d+)").Groups(1).Value
        ' The first save moves the file from the account folder to the item's id folder, so only
        ' the new path is served.
        Assert.Equal(HttpStatusCode.OK, Status(src.Replace("/admin/", "/" & id & "/")))
        Assert.Equal(HttpStatusCode.NotFound, Status(src))
    End Sub

    ' ---------------------------------------------------------------- expiry

    <Fact>
    Public Sub ExpiredItemIsNeitherPublishedNorDeployed()
        ' on the example customer site, so that the services and the customer page hold the item
        Dim b As Browser = SignInAdmin(), box As String = Unique("box"), text As String = Unique("<p>") & "</p>"
        ' The example customer site is used because both the services and its customer page show
        ' the container's content, letting the test watch the item disappear from each.
        OpenCms(b, Sites.Site().site_name)
        Assert.EndsWith("Content container has been saved.", NewBox(b, box, "/default.aspx"))
        ClickInRow(b, box, "lnkSelectBox")
        Click(b, "lnkNewContent")
        ' the editor keeps an expiry's hour and minute: a whole minute, 30 to 90 seconds ahead
        Press(b, "btPublish", Fields(b, "content_desc", "one", "ftb", text, "expire_dt", Date.Now.AddSeconds(90).ToString("yyyy-MM-dd HH:mm:00")))
        Press(b, "btDeploy")
        Click(b, "lnkCloseContent")
        ' Indexes 3 and 4 of an item row are published and deployed, both Yes before the expiry.
        Assert.Equal({"Yes", "Yes"}, Cells(b, "one").Skip(3).Take(2))
        ' The box id is read from the database because the customer page and the preview service
        ' are addressed by it.
        Dim id As Object = Query("SELECT box_id FROM contentbox WHERE box_name = '" & box & "'")
        ' One address asks the preview service for the container's content and the other is the
        ' customer page on the preview site; both must hold the text before the expiry.
        Dim pages = {$"{Sites.PreviewService}cms/?rtype=cms&box_id={id}", $"{Sites.PreviewSite}default.aspx?box_id={id}"}
        Assert.All(pages, Sub(p) Assert.Contains(text, Sites.Text(p)))
        ' The admin site's timer runs the expiry once a minute.
        For i As Integer = 1 To 36
            ' Polls every five seconds for up to 36 rounds, about three minutes, reloading the
            ' items each time, until the item shows as unpublished.
            If Cells(b, "one")(3) = "No" Then Exit For
            Threading.Thread.Sleep(5000)
            Click(b, "lnkReloadContentItems")
        Next
        Assert.Equal({"No", "No"}, Cells(b, "one").Skip(3).Take(2))
        ' the timer clears the container on the services right after, with no clear by hand
        For i As Integer = 1 To 10
            ' Polls once a second for up to ten seconds until neither page still shows the text.
            If Not pages.Any(Function(p) Sites.Text(p).Contains(text)) Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.All(pages, Sub(p) Assert.DoesNotContain(text, Sites.Text(p)))
    End Sub
End Class

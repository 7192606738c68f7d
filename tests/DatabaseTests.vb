Imports BXMCSDBLayer
Imports BXCMSObjectUtility

' Tests of the MariaDB schema (database/bxcms.sql) through PI, as the program calls it; they need
' MariaDB running with the schema loaded. Names carry a Guid part, so runs and order don't matter.
' One collection: with shadow copying, Mono now and then fails to load the provider when several
' threads load it at once.
Friend Module Db
    Function Unique(prefix As String) As String
        ' The Guid in "N" format is 32 hex digits, of which the first 12 are kept. For example,
        ' Unique("site") gives "site" followed by 12 hex digits, 16 characters in all.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' PI calls report failure by returning Nothing and leaving a message in err. Check fails the
    ''' test with that message, and otherwise passes the value through so a call can be chained, as
    ''' in Check(...).Single().
    ''' </summary>
    Function Check(Of T)(value As T, err As String) As T
        Assert.True(value IsNot Nothing, err)
        Return value
    End Function

    Function NewAccount(uid As String, pwd As String, site_str As String, Optional modUser As String = "admin") As Integer
        Dim err As String = "", id As Integer? = Nothing
        ' id starts as Nothing, so UpdateAccount inserts and writes the new id back into id. A
        ' non-positive id means the row was refused; the tests show -1 for a duplicate uid.
        ' site_str holds entries of the form "siteId^publisher^deployer^siteAdmin" joined by "|",
        ' and each flag may be 1/0 or True/False.
        Check(PI.UpdateAccount(id, New AccountUpdate With {.account_uid = uid, .account_pwd = pwd, .isAdmin = False, .site_str = site_str, .modUser = modUser}, err), err)
        Assert.True(id > 0)
        Return id.Value
    End Function

    Function NewSite(Optional modUser As String = "admin") As Integer
        Dim err As String = "", id As Integer? = Nothing, name As String = Unique("site")
        ' The name and both site URLs derive from one unique name, so they cannot collide with
        ' other sites. The service URLs are fixed values that the delivery and site tests read
        ' back. modUser is counted in that user's ActionCounter.
        Check(PI.UpdateSite(id, New SiteUpdate With {.site_name = name, .site_url_prev = "http://prev/" & name, .site_url_prod = "http://prod/" & name,
            .site_svc_prev = "http://svc-prev", .site_svc_prod = "http://svc-prod", .site_max_file_size = 100000, .modUser = modUser}, err), err)
        Assert.True(id > 0)
        Return id.Value
    End Function

    Function NewBox(site_id As Integer, Optional name As String = Nothing, Optional modUser As String = "admin") As Integer
        Dim err As String = "", id As Integer? = Nothing
        ' box_desc "d" and the URL "/page.aspx" are read back by the container and content tests.
        Check(PI.UpdateContentBox(id, New ContentBoxUpdate With {.site_id = site_id, .box_name = If(name, Unique("box")), .box_desc = "d", .box_relative_url = "/page.aspx", .modUser = modUser}, err), err)
        Assert.True(id > 0)
        Return id.Value
    End Function

    Function NewContent(box_id As Integer, text As String, Optional expire As Date? = Nothing, Optional modUser As String = "admin") As Integer
        Dim err As String = "", id As Integer? = Nothing
        Check(PI.UpdateContent(id, New ContentUpdate With {.box_id = box_id, .content_desc = "desc", .content_text = text, .expire_dt = expire, .modUser = modUser}, err), err)
        Assert.True(id > 0)
        Return id.Value
    End Function

    ''' <summary>
    ''' Action ids as the tests show them: 6 publishes to preview, 7 unpublishes, 8 makes the item
    ''' the container's default, 9 removes the default, 10 deploys and 11 undeploys.
    ''' </summary>
    Sub Status(content_id As Integer, action_id As Integer)
        Dim err As String = ""
        Check(PI.ChangeContentStatus(content_id, action_id, "admin", err), err)
    End Sub

    Function Item(content_id As Integer) As sp_content_selectResult
        Dim err As String = ""
        ' Single fails the test unless the id matches exactly one row.
        Return Check(PI.GetContent(content_id, Nothing, err), err).Single()
    End Function

    Function Box(box_id As Integer) As sp_contentbox_selectResult
        Dim err As String = ""
        Return Check(PI.GetContentBox(box_id, Nothing, Nothing, err), err).Single()
    End Function

    Function Account(account_id As Integer) As sp_useraccount_selectResult
        Dim err As String = ""
        Return Check(PI.GetUserAccount(account_id, Nothing, Nothing, Nothing, Nothing, err), err).Single()
    End Function

    Function Login(uid As String, pwd As String) As List(Of sp_useraccount_selectResult)
        Dim err As String = ""
        ' A wrong password or an inactive account gives an empty list, not Nothing, so Check
        ' passes and the callers assert on the count.
        Return Check(PI.LoginAccount(uid, pwd, err), err)
    End Function

    Function Rights(account_id As Integer) As List(Of sp_site_selectResult)
        Dim err As String = ""
        ' Filtering GetSite by account gives one row per site on which the account holds rights,
        ' each with that account's flags.
        Return Check(PI.GetSite(Nothing, Nothing, account_id, err), err)
    End Function
End Module

<Collection("Database")>
Public Class DatabaseAccountTests
    <Fact>
    Public Sub SeededAdminSignsIn()
        ' The schema seeds an admin account with this password.
        Dim rows = Login("admin", "admin123")
        Assert.True(rows.Single().isAdmin)
        Assert.Empty(Login("admin", "wrong"))
    End Sub

    <Fact>
    Public Sub PasswordFiltersOnlyWhenGiven()
        Dim uid = Unique("u"), id = NewAccount(uid, "secret1", "")
        Dim err As String = ""
        ' The third argument filters only when it is given: Nothing matches any password, while a
        ' given value must match the stored one.
        Assert.Single(Check(PI.GetUserAccount(id, uid, Nothing, True, Nothing, err), err))
        Assert.Single(Check(PI.GetUserAccount(id, uid, "secret1", True, Nothing, err), err))
        Assert.Empty(Check(PI.GetUserAccount(id, uid, "secret2", True, Nothing, err), err))
        Assert.False(Account(id).isAdmin)
    End Sub

    <Fact>
    Public Sub InactiveAccountCannotSignIn()
        Dim uid = Unique("u"), id = NewAccount(uid, "secret1", "")
        Dim err As String = ""
        ' Deactivation blocks sign-in without deleting the account, and reactivation makes the
        ' same password work again.
        Check(PI.ActivateDeactivateAccount(id, False, "admin", err), err)
        Assert.Empty(Login(uid, "secret1"))
        Assert.False(Account(id).isActive)
        Check(PI.ActivateDeactivateAccount(id, True, "admin", err), err)
        Assert.Single(Login(uid, "secret1"))
    End Sub

    <Fact>
    Public Sub DuplicateNameComesBackMinusOne()
        Dim uid = Unique("u"), other = NewAccount(Unique("u"), "pwd", "")
        NewAccount(uid, "pwd", "")
        Dim err As String = "", id As Integer? = Nothing
        ' A duplicate uid is refused by setting id to -1 rather than by filling err. This holds
        ' both for a new account and for renaming another account to the taken uid.
        Check(PI.UpdateAccount(id, New AccountUpdate With {.account_uid = uid, .account_pwd = "x", .modUser = "admin"}, err), err)
        Assert.Equal(-1, id)
        id = other
        Check(PI.UpdateAccount(id, New AccountUpdate With {.account_uid = uid, .modUser = "admin"}, err), err)
        Assert.Equal(-1, id)
    End Sub

    <Fact>
    Public Sub NullLeavesStoredValues()
        Dim site = NewSite(), uid = Unique("u"), id = NewAccount(uid, "oldpwd", site & "^1^0^1")
        ' as ChangePWD sends it: the password and modUser only
        Dim err As String = "", changed As Integer? = id
        ' Fields left Nothing keep their stored values. Only the password changes here; the uid,
        ' isAdmin and the single site right stay as they were.
        Check(PI.UpdateAccount(changed, New AccountUpdate With {.account_pwd = "newpwd", .modUser = uid}, err), err)
        Assert.Equal(id, changed)
        Assert.Empty(Login(uid, "oldpwd"))
        Assert.Equal(id, Login(uid, "newpwd").Single().account_id)
        Assert.False(Account(id).isAdmin)
        Assert.Equal(1, Account(id).SiteCounter)
    End Sub

    <Fact>
    Public Sub SiteStringReplacesRights()
        Dim s1 = NewSite(), s2 = NewSite()
        ' The flags run publisher, deployer, site admin, as r1 "^1^0^0" turning into True, False,
        ' False shows. The text form "^False^True^True" is read the same way.
        Dim id = NewAccount(Unique("u"), "pwd", s1 & "^1^0^0|" & s2 & "^False^True^True")
        Dim rows = Rights(id)
        Assert.Equal(2, Account(id).SiteCounter)
        Dim r1 = rows.Single(Function(r) r.site_id = s1), r2 = rows.Single(Function(r) r.site_id = s2)
        Assert.Equal({True, False, False}, {r1.isPublisher.Value, r1.isDeployer.Value, r1.isSiteAdmin.Value})
        Assert.Equal({False, True, True}, {r2.isPublisher.Value, r2.isDeployer.Value, r2.isSiteAdmin.Value})

        Dim err As String = "", same As Integer? = id
        ' A new site_str replaces the whole set of rights instead of merging, so only s2 is left.
        ' An empty string removes every right, unlike Nothing, which keeps them.
        Check(PI.UpdateAccount(same, New AccountUpdate With {.site_str = s2 & "^1^1^0", .modUser = "admin"}, err), err)
        Assert.Equal(s2, Rights(id).Single().site_id)
        Check(PI.UpdateAccount(same, New AccountUpdate With {.site_str = "", .modUser = "admin"}, err), err)
        Assert.Empty(Rights(id))
        Assert.Equal(0, Account(id).SiteCounter)
    End Sub

    <Fact>
    Public Sub CountersAndDelete()
        Dim uid = Unique("u"), id = NewAccount(uid, "pwd", "")
        Assert.Equal(0, Account(id).ActionCounter)
        ' ActionCounter counts the changes recorded with this uid as modUser. Creating one site as
        ' that user raises it from 0 to 1.
        NewSite(uid)
        Assert.Equal(1, Account(id).ActionCounter)
        Dim err As String = ""
        Check(PI.DeleteAccount(id, "admin", err), err)
        Assert.Empty(Check(PI.GetUserAccount(id, Nothing, Nothing, Nothing, Nothing, err), err))
    End Sub
End Class

<Collection("Database")>
Public Class DatabaseSiteTests
    <Fact>
    Public Sub DuplicatesComeBackAsCodes()
        Dim err As String = "", id = NewSite(), other = NewSite()
        Dim s = Check(PI.GetSite(id, Nothing, Nothing, err), err)(0)
        ' Each try repeats exactly one field of the existing site s. Trying the name gives -1, the
        ' preview URL -2 and the production URL -3, so try i must yield -(i + 1).
        Dim tries = {New SiteUpdate With {.site_name = s.site_name, .site_url_prev = Unique("p"), .site_url_prod = Unique("q")},
                     New SiteUpdate With {.site_name = Unique("n"), .site_url_prev = s.site_url_prev, .site_url_prod = Unique("q")},
                     New SiteUpdate With {.site_name = Unique("n"), .site_url_prev = Unique("p"), .site_url_prod = s.site_url_prod}}
        For i = 0 To 2
            tries(i).site_svc_prev = "a" : tries(i).site_svc_prod = "b" : tries(i).site_max_file_size = 1 : tries(i).modUser = "admin"
            Dim newId As Integer? = Nothing, otherId As Integer? = other
            Check(PI.UpdateSite(newId, tries(i), err), err)
            ' The same code comes back whether the duplicate is a new site (newId Nothing) or an
            ' update of another site.
            Check(PI.UpdateSite(otherId, tries(i), err), err)
            Assert.Equal(-(i + 1), newId)
            Assert.Equal(-(i + 1), otherId)
        Next
        ' a site may keep its own values
        Dim sameId As Integer? = id
        Check(PI.UpdateSite(sameId, New SiteUpdate With {.site_name = s.site_name, .site_url_prev = s.site_url_prev, .site_url_prod = s.site_url_prod,
            .site_max_file_size = 5000000000L, .modUser = "admin"}, err), err)
        Assert.Equal(id, sameId)
        s = Check(PI.GetSite(id, Nothing, Nothing, err), err)(0)
        Assert.Equal(5000000000L, s.site_max_file_size)
        Assert.Equal("http://svc-prev", s.site_svc_prev)
    End Sub

    <Fact>
    Public Sub AdminsSeeEverySiteWithEveryRight()
        Dim id = NewSite()
        Dim err As String = ""
        Dim adminId = Check(PI.GetUserAccount(Nothing, "admin", Nothing, Nothing, True, err), err).Single().account_id
        ' The admin still sees the deactivated site, with every right set on its row. GetSite with
        ' True as the second argument leaves the inactive site out.
        Check(PI.ActivateDeactivateSite(id, False, "admin", err), err)
        Dim row = Rights(adminId).Single(Function(r) r.site_id = id)
        Assert.True(row.isSiteAdmin AndAlso row.isPublisher AndAlso row.isDeployer)
        Assert.False(row.isActive)
        Assert.Empty(Check(PI.GetSite(id, True, Nothing, err), err))
    End Sub

    <Fact>
    Public Sub RowPerAccountWithRights()
        Dim id = NewSite(), a1 = NewAccount(Unique("u"), "p", ""), a2 = NewAccount(Unique("u"), "p", "")
        Dim err As String = "", x As Integer? = a1
        ' Only a1 gets rights on the site, so the rows hold a1 and never a2. Every row carries the
        ' site's BoxCounter, here 2 after two containers.
        Check(PI.UpdateAccount(x, New AccountUpdate With {.site_str = id & "^1^1^1", .modUser = "admin"}, err), err)
        NewBox(id) : NewBox(id)
        Dim rows = Check(PI.GetSite(id, Nothing, Nothing, err), err)
        Assert.Contains(rows, Function(r) r.account_id = a1 AndAlso r.isSiteAdmin = True)
        Assert.DoesNotContain(rows, Function(r) r.account_id = a2)
        Assert.All(rows, Sub(r) Assert.Equal(2, r.BoxCounter))
    End Sub

    <Fact>
    Public Sub DeleteSite()
        Dim id = NewSite(), err As String = ""
        Check(PI.DeleteSite(id, "admin", err), err)
        Assert.Empty(Check(PI.GetSite(id, Nothing, Nothing, err), err))
    End Sub
End Class

<Collection("Database")>
Public Class DatabaseContainerTests
    <Fact>
    Public Sub DuplicateNameWithinSite()
        Dim s1 = NewSite(), s2 = NewSite(), name = Unique("box"), b1 = NewBox(s1, name)
        ' The same box name in another site is allowed. Within s1 it comes back as -1, whether
        ' inserting or renaming b2.
        NewBox(s2, name)
        Dim err As String = "", id As Integer? = Nothing
        Check(PI.UpdateContentBox(id, New ContentBoxUpdate With {.site_id = s1, .box_name = name, .box_relative_url = "/x", .modUser = "admin"}, err), err)
        Assert.Equal(-1, id)
        Dim b2 As Integer? = NewBox(s1)
        Check(PI.UpdateContentBox(b2, New ContentBoxUpdate With {.site_id = s1, .box_name = name, .box_relative_url = "/x", .modUser = "admin"}, err), err)
        Assert.Equal(-1, b2)
        Dim same As Integer? = b1
        ' An update keeping its own name succeeds. box_desc, left Nothing, stays "d".
        Check(PI.UpdateContentBox(same, New ContentBoxUpdate With {.site_id = s1, .box_name = name, .box_relative_url = "/new", .modUser = "admin"}, err), err)
        Assert.Equal("/new", Box(b1).box_relative_url)
        Assert.Equal("d", Box(b1).box_desc)
    End Sub

    <Fact>
    Public Sub CountsAndDeactivation()
        Dim b = NewBox(NewSite()), c1 = NewContent(b, "one"), c2 = NewContent(b, "two")
        NewContent(b, "three")
        ' After these calls c1 is published, deployed and default, and c2 is published only. That
        ' gives counts of 3 items, 2 on preview and 1 deployed.
        Status(c1, 6) : Status(c1, 10) : Status(c1, 8) : Status(c2, 6)
        Dim r = Box(b)
        Assert.Equal({3, 2, 1}, {r.ContentCount.Value, r.PreviewContentCount.Value, r.DeployedContentCount.Value})
        Dim err As String = ""
        ' Deactivating the container drops the preview and deployed counts to 0 and strips every
        ' status from its items, while the items themselves remain.
        Check(PI.ActivateDeactivateContentBox(b, False, "admin", err), err)
        r = Box(b)
        Assert.False(r.isActive)
        Assert.Equal({3, 0, 0}, {r.ContentCount.Value, r.PreviewContentCount.Value, r.DeployedContentCount.Value})
        Dim i1 = Item(c1)
        Assert.False(i1.isPublished OrElse i1.isDeployed OrElse i1.isDefault)
        Check(PI.ActivateDeactivateContentBox(b, True, "admin", err), err)
        Assert.True(Box(b).isActive)
    End Sub

    <Fact>
    Public Sub DeleteContainer()
        Dim s = NewSite(), b = NewBox(s), err As String = ""
        Check(PI.DeleteContentBox(b, "admin", err), err)
        Assert.Empty(Check(PI.GetContentBox(Nothing, Nothing, s, err), err))
    End Sub
End Class

<Collection("Database")>
Public Class DatabaseContentTests
    <Fact>
    Public Sub NewAndReplicatedItemsHaveNoStatus()
        Dim b = NewBox(NewSite()), expire As Date = Date.Now.AddDays(2), c = NewContent(b, "<p>text</p>", expire)
        ' The source is published and default before it is copied, so the copy's empty status
        ' shows that statuses are not carried over.
        Status(c, 6) : Status(c, 8)
        ' replication as the CMS control does it: the item's fields without an id
        Dim src = Item(c), err As String = "", copy As Integer? = Nothing
        Check(PI.UpdateContent(copy, New ContentUpdate With {.box_id = src.box_id, .content_text = src.content_text, .expire_dt = src.expire_dt, .modUser = "admin"}, err), err)
        Dim r = Item(copy.Value)
        Assert.NotEqual(c, copy.Value)
        Assert.False(r.isDefault OrElse r.isPublished OrElse r.isDeployed)
        Assert.Equal("<p>text</p>", r.content_text)
        ' The expiry is compared at minute precision. DefaultContentForBox on the copy names the
        ' container's default item, c, and box_relative_url comes from the container.
        Assert.Equal(expire.ToString("yyyy-MM-dd HH:mm"), r.expire_dt.Value.ToString("yyyy-MM-dd HH:mm"))
        Assert.Equal(c, r.DefaultContentForBox)
        Assert.Equal("/page.aspx", r.box_relative_url)
    End Sub

    <Fact>
    Public Sub SaveStoresDescriptionAndExpiryAsGiven()
        Dim c = NewContent(NewBox(NewSite()), "a", Date.Now.AddDays(1))
        Dim err As String = "", id As Integer? = c
        ' Unlike accounts and sites, an item update stores exactly what is sent. The description
        ' and expiry left Nothing are cleared.
        Check(PI.UpdateContent(id, New ContentUpdate With {.content_text = "b", .modUser = "admin"}, err), err)
        Dim r = Item(c)
        Assert.Equal("b", r.content_text)
        Assert.Null(r.expire_dt)
        Assert.Null(r.content_desc)
    End Sub

    <Fact>
    Public Sub StatusChanges()
        Dim b = NewBox(NewSite()), c1 = NewContent(b, "1"), c2 = NewContent(b, "2")
        ' 0 stands for a container without a default. Setting c2 as default takes the default from
        ' c1, so each container keeps at most one.
        Assert.Equal(0, Item(c1).DefaultContentForBox)
        Status(c1, 8)
        Status(c2, 8)
        Assert.False(Item(c1).isDefault)
        Assert.True(Item(c2).isDefault)
        Assert.Equal(c2, Item(c1).DefaultContentForBox)
        Status(c2, 9)
        Assert.Equal(0, Item(c1).DefaultContentForBox)
        ' 6 then 10 leave c1 published and deployed. 11 later undeploys it, and 7 unpublishes it.
        Status(c1, 6) : Status(c1, 10)
        Assert.True(Item(c1).isPublished AndAlso Item(c1).isDeployed)
        Status(c1, 11)
        Assert.False(Item(c1).isDeployed)
        Status(c1, 7)
        Assert.False(Item(c1).isPublished)
    End Sub

    <Fact>
    Public Sub DeleteItem()
        Dim b = NewBox(NewSite()), c = NewContent(b, "x"), err As String = ""
        Check(PI.DeleteContent(c, "admin", err), err)
        Assert.Empty(Check(PI.GetContent(Nothing, b, err), err))
    End Sub

    <Fact>
    Public Sub DeliveryChoosesPublishedOrDeployedDefaultFirst()
        Dim err As String = ""
        ' The settings are the started admin site's own, put back at the end: "/" and its run folder.
        Dim adminPath As String = If(Environment.GetEnvironmentVariable("BXCMS_RUN"), "/tmp/bxcms") & "/admin/"
        ' The first argument is the application path, which becomes the prefix of path_original.
        ' The second is the physical folder, which follows "?file=" in path_new after the site's
        ' service URL.
        Check(PI.UpdateSiteSettings("/admin", adminPath, err), err)
        Dim b = NewBox(NewSite())
        ' The four items end as follows: plain is published and deployed, dflt is published and
        ' default, expired is published but expired an hour ago, and the draft has no status.
        Dim plain = NewContent(b, "plain"), dflt = NewContent(b, "default"), expired = NewContent(b, "old", Date.Now.AddHours(-1))
        NewContent(b, "draft")
        For Each c In {plain, dflt, expired}
            Status(c, 6)
        Next
        Status(dflt, 8) : Status(plain, 10)

        ' Mode 0 (preview) returns the published, unexpired items with the default first: dflt,
        ' then plain. Mode 1 returns only the deployed item, plain.
        Dim prev = Check(PI.DeliverContent(b, 0, err), err)
        Assert.Equal({dflt, plain}, prev.Select(Function(r) r.content_id).ToArray())
        Assert.Equal("/admin/BXCMS_ContentFolder/", prev(0).path_original)
        Assert.Equal("http://svc-prev/?file=" & adminPath & "BXCMS_ContentFolder/", prev(0).path_new)
        Dim prod = Check(PI.DeliverContent(b, 1, err), err).Single()
        Assert.Equal("plain", prod.content_text)
        Assert.Equal("http://svc-prod/?file=" & adminPath & "BXCMS_ContentFolder/", prod.path_new)

        Check(PI.UpdateSiteSettings("/", adminPath, err), err)
        ' With "/" as the application path, the prefix drops to "/BXCMS_ContentFolder/". A
        ' deactivated container delivers nothing.
        Assert.Equal("/BXCMS_ContentFolder/", Check(PI.DeliverContent(b, 1, err), err).Single().path_original)
        Check(PI.ActivateDeactivateContentBox(b, False, "admin", err), err)
        Assert.Empty(Check(PI.DeliverContent(b, 0, err), err))
    End Sub

    <Fact>
    Public Sub ExpiredItemsLoseStatus()
        ' c expired five minutes ago while keep expires tomorrow. Both are published and deployed,
        ' and c is also default.
        Dim b = NewBox(NewSite()), c = NewContent(b, "x", Date.Now.AddMinutes(-5)), keep = NewContent(b, "y", Date.Now.AddDays(1))
        For Each i In {c, keep}
            Status(i, 6) : Status(i, 10)
        Next
        Status(c, 8)
        Dim err As String = ""
        ' ContentExpired lists c with its container and strips all of c's statuses, leaving keep
        ' deployed. A second call no longer lists c.
        Dim expired = Check(PI.ContentExpired(err), err)
        Assert.Equal(b, expired.Single(Function(r) r.content_id = c).box_id)
        Assert.DoesNotContain(expired, Function(r) r.content_id = keep)
        Dim r1 = Item(c)
        Assert.False(r1.isPublished OrElse r1.isDeployed OrElse r1.isDefault)
        Assert.True(Item(keep).isDeployed)
        Assert.DoesNotContain(Check(PI.ContentExpired(err), err), Function(r) r.content_id = c)
    End Sub
End Class

<Collection("Database")>
Public Class DatabaseHistoryTests
    <Fact>
    Public Sub EveryChangeWritesHistory()
        ' The same user creates the site, the container and the item, so the user's history has
        ' exactly six rows. They are the three creations, the publish, the container's
        ' deactivation and the cascade entry on the item.
        Dim user = Unique("u"), b = NewBox(NewSite(user), Nothing, user), c = NewContent(b, "x", Nothing, user)
        Dim err As String = ""
        Check(PI.ChangeContentStatus(c, 6, user, err), err)
        Check(PI.ActivateDeactivateContentBox(b, False, user, err), err)

        ' Rows come newest first. The item's history also records the change made through its
        ' container.
        Dim itemRows = Check(PI.GetActionHistory(c, "ContentText", err), err)
        Assert.Equal({"Container deactivated: un-published, un-deployed, default status removed", "Published to preview", "Created"},
                     itemRows.Select(Function(r) r.action_desc).ToArray())
        Assert.All(itemRows, Sub(r) Assert.Equal(user, r.modUser))
        Dim boxRows = Check(PI.GetActionHistory(b, "ContentBox", err), err)
        Assert.Equal({"Deactivated", "Created"}, boxRows.Select(Function(r) r.action_desc).ToArray())

        Dim mine = Check(PI.GetUserActionHistory(user, err), err)
        Assert.Equal(6, mine.Count)
        Assert.Contains(mine, Function(r) r.activity_desc = "Container ID=" & b AndAlso r.action_desc = "Deactivated")
        Assert.Contains(mine, Function(r) r.activity_desc = "Content item ID=" & c AndAlso r.action_desc = "Published to preview")
        ' The site row is matched by its prefix, because the site's id and its unique name are not
        ' kept here.
        Assert.Contains(mine, Function(r) r.activity_desc.StartsWith("Site ID=") AndAlso r.history_note.StartsWith("site name: site"))
    End Sub
End Class

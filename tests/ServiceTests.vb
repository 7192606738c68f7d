Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports BXMCSDBLayer
Imports BXCMSObjectUtility
Imports UtilityLibrary
Imports Tests.Sites

' The started sites (start.sh): admin on the port of BXCMS_ADMIN_URL, the preview and production
' content services on +1 and +2, the example customer site on them at +3 and +4. The tests use one
' web site with those URLs (made through the admin's WebSite control when missing) and a new
' container for each test.
Friend NotInheritable Class Sites
    ''' <summary>
    ''' Every service and site address below is built from the scheme, host and port of this admin
    ''' address.
    ''' </summary>
    Private Shared ReadOnly Admin As New Uri(Browser.AdminUrl)
    ''' <summary>
    ''' Each value is the admin address with its port raised by the given offset; Uri.ToString ends
    ''' a root address with "/", so callers append "cms/" or "?" directly and trim the slash where
    ''' the site record holds the URL without it.
    ''' </summary>
    Public Shared ReadOnly PreviewService As String = Url(1), ProductionService As String = Url(2)
    Public Shared ReadOnly PreviewSite As String = Url(3), ProductionSite As String = Url(4)
    Public Shared ReadOnly RunFolder As String = If(Environment.GetEnvironmentVariable("BXCMS_RUN"), "/tmp/bxcms")
    ''' <summary>
    ''' Token encrypts the service token text, so services accept it and answer "OK"; WrongToken
    ''' encrypts other text and is answered with "Access denied".
    ''' </summary>
    Public Shared ReadOnly Token As String = MakeToken("bxcms-service-token"), WrongToken As String = MakeToken("someone-else")
    ''' <summary>
    ''' Cached for the whole run and shared by every test, so the site is looked up, or created,
    ''' only once.
    ''' </summary>
    Private Shared _site As sp_site_selectResult

    Private Shared Function Url(offset As Integer) As String
        Return New UriBuilder(Admin.Scheme, Admin.Host, Admin.Port + offset).Uri.ToString()
    End Function

    Private Shared Function MakeToken(name As String) As String
        ' No key is passed, so the call's default key is used; the cipher text is URL-encoded
        ' because it travels in the pwd query parameter, where base64 characters such as "+", "/"
        ' and "=" would otherwise be altered.
        Return WebUtility.UrlEncode(CryptoCore.Encrypt(name, "", Nothing))
    End Function

    Shared Function Site() As sp_site_selectResult
        ' A site left by an earlier run is reused when its preview URL matches.
        If _site Is Nothing Then _site = FindSite()
        If _site Is Nothing Then
            ' Only when no such site exists is one made, through the admin's new-site form, with a
            ' unique name and the four started addresses.
            Dim b = AdminSiteTests.SignInAdmin()
            b.Post(b.NameOf_("lnkNewSite"))
            b.Post(b.NameOf_("btUpdate"), New Dictionary(Of String, String) From {{b.NameOf_("site_name"), Unique("example")},
                {b.NameOf_("site_url_prev"), PreviewSite.TrimEnd("/"c)}, {b.NameOf_("site_url_prod"), ProductionSite.TrimEnd("/"c)},
                {b.NameOf_("site_svc_prev"), PreviewService}, {b.NameOf_("site_svc_prod"), ProductionService}, {b.NameOf_("site_max_file_size"), "1000000"}}, True)
            ' Looked up again after the form is posted, so the result is whatever the admin
            ' actually saved; the first match wins if several sites share the preview URL.
            _site = FindSite()
        End If
        Return _site
    End Function

    Private Shared Function FindSite() As sp_site_selectResult
        Dim err As String = ""
        Return Check(PI.GetSite(Nothing, Nothing, Nothing, err), err).FirstOrDefault(Function(s) s.site_url_prev = PreviewSite.TrimEnd("/"c))
    End Function

    ''' <summary>A new container of the site, shown by the example page, with one item whose status
    ''' actions (6 publish, 10 deploy) are applied.</summary>
    Shared Function Publish(text As String, ParamArray actions As Integer()) As (box As Integer, item As Integer)
        ' box starts empty and is read back as box.Value after UpdateContentBox, so that call sets
        ' it to the new container's id.
        Dim err As String = "", box As Integer? = Nothing
        ' A unique name gives every test its own container; "/default.aspx" is the example page
        ' that shows it.
        Check(PI.UpdateContentBox(box, New ContentBoxUpdate With {.site_id = Site().site_id, .box_name = Unique("box"), .box_relative_url = "/default.aspx", .modUser = "admin"}, err), err)
        Dim item = NewContent(box.Value, text)
        ' Actions are applied in the given order, so (6, 10) publishes and then deploys; with no
        ' actions the item stays unpublished.
        For Each a In actions
            Status(item, a)
        Next
        Return (box.Value, item)
    End Function

    ''' <summary>As Publish, with a 200x100 PNG in the container's content folder shown at 50x25.</summary>
    Shared Function PublishImage(ParamArray actions As Integer()) As (box As Integer, item As Integer)
        Dim err As String = ""
        ' the admin's folder, as the admin site records it (another started admin may have written its own)
        Check(PI.UpdateSiteSettings("/", RunFolder & "/admin/", err), err)
        ' The item starts with empty text and gets its HTML only once the image file exists.
        Dim p = Publish("", actions)
        ' With an empty file name ImagePath gives the container's folder, ending in "/".
        Directory.CreateDirectory(ImagePath(p.box, ""))
        Using bmp As New Drawing.Bitmap(200, 100)
            bmp.Save(ImagePath(p.box), Drawing.Imaging.ImageFormat.Png)
        End Using
        ' The tag asks for half the 200x100 bitmap, so a correctly resized delivery measures
        ' 50x25.
        SetText(p.item, $"<p>{p.box}</p><img src=""/BXCMS_ContentFolder/{p.box}/pic.png"" width=""50"" height=""25"" />")
        Return p
    End Function

    Shared Function ImagePath(box As Integer, Optional file As String = "pic.png") As String
        Return $"{RunFolder}/admin/BXCMS_ContentFolder/{box}/{file}"
    End Function

    Shared Sub SetText(item As Integer, text As String)
        Dim err As String = "", id As Integer? = item
        Check(PI.UpdateContent(id, New ContentUpdate With {.content_text = text, .modUser = "admin"}, err), err)
    End Sub

    Shared Function Fetch(address As String) As HttpResponseMessage
        Using client As New HttpClient()
            ' GetAsync buffers the whole body by default, so the returned response can still be
            ' read after the client is disposed.
            Return client.GetAsync(address).Result
        End Using
    End Function

    Shared Function Text(address As String) As String
        Return Fetch(address).Content.ReadAsStringAsync().Result
    End Function

    Shared Function Content(service As String, box As Integer) As String
        Return Text($"{service}cms/?rtype=cms&box_id={box}")
    End Function

    Shared Function ImageSize(address As String) As Drawing.Size
        Dim r = Fetch(address)
        ' Checked before decoding, so an error page shows up as a wrong content type rather than
        ' as a decoding failure.
        Assert.Equal("image/png", r.Content.Headers.ContentType.MediaType)
        Using img = Drawing.Image.FromStream(r.Content.ReadAsStreamAsync().Result)
            Return img.Size
        End Using
    End Function
End Class

Public Class ServiceTests
    Private Shared Function Delivered(service As String, box As Integer) As String
        ' The form the services rewrite the stored relative src into: an absolute lower-case path
        ' in the admin folder as the file parameter, the overwrite flag, and the tag's own width
        ' and height.
        Return $"<p>{box}</p><img src=""{service}?file={RunFolder}/admin/bxcms_contentfolder/{box}/pic.png&bxcmsoverwrite=true&width=50&height=25"" width=""50"" height=""25"" />"
    End Function

    <Fact>
    Public Sub PreviewDeliversPublishedItemFromDatabase()
        Dim box = PublishImage(6).box
        Assert.Equal(Delivered(PreviewService, box), Content(PreviewService, box))
        ' Published only, not deployed, so production delivers an empty string.
        Assert.Equal("", Content(ProductionService, box))
    End Sub

    <Fact>
    Public Sub TextBeforeTheTagsMayHoldAGreaterThanSign()
        Dim p = PublishImage(6)
        ' The text before the tags holds ">", which must not cut the delivered HTML short; only
        ' the paragraph differs from the usual delivery.
        SetText(p.item, $"<p>1 > 0</p><img src=""/BXCMS_ContentFolder/{p.box}/pic.png"" width=""50"" height=""25"" />")
        Assert.Equal(Delivered(PreviewService, p.box).Replace($"<p>{p.box}</p>", "<p>1 > 0</p>"), Content(PreviewService, p.box))
    End Sub

    <Fact>
    Public Sub ProductionDeliversDeployedItemThroughSvcms()
        Dim box = PublishImage(6, 10).box
        Assert.Equal(Delivered(ProductionService, box), Content(ProductionService, box))
    End Sub

    <Fact>
    Public Sub ImagesAreServedResized()
        Dim box = PublishImage(6, 10).box
        For Each service In {PreviewService, ProductionService}
            ' The src comes from the delivered HTML rather than from Delivered, so the test
            ' follows whatever address each service actually hands out.
            Dim src = Regex.Match(Content(service, box), "src=""([^""]*)""").Groups(1).Value
            Assert.Equal(New Drawing.Size(50, 25), ImageSize(src))
        Next
        ' Without width and height the file parameter gives the stored 200x100 image unchanged.
        Assert.Equal(New Drawing.Size(200, 100), ImageSize($"{PreviewService}?file={ImagePath(box)}"))
    End Sub

    <Fact>
    Public Sub UnpublishInCmsClearsCachedContent()
        ' A unique text tells the cached answer apart from the database value.
        Dim p = Publish(Unique("<p>") & "</p>", 6)
        Dim cached = Content(PreviewService, p.box)
        SetText(p.item, "<p>changed</p>")
        ' The database change is not visible yet, which shows the preview service answers from its
        ' cache.
        Assert.Equal(cached, Content(PreviewService, p.box))

        Dim b = AdminSiteTests.SignInAdmin()
        b.Post(b.LinkTarget(Site().site_name))
        b.Post(b.NameOf_("lnkProceed"))
        ' The row's control prefix is taken from the hidden box_id field that holds this
        ' container's id; appending lnkSelectBox gives that row's link.
        b.Post(Regex.Match(b.Html, "name=""([^""]*\$)box_id"" value=""" & p.box & """").Groups(1).Value & "lnkSelectBox")
        b.Post(Regex.Match(b.Html, "name=""([^""]*\$)content_id"" value=""" & p.item & """").Groups(1).Value & "lnkEditContent")
        ' On an already published item the publish button un-publishes, as the message asserted
        ' next shows.
        b.Post(b.NameOf_("btPublish"), Nothing, True)
        ' shown only when the service answered "OK", which it does once the example page answered the forwarded clear
        Assert.Contains("Content has been un-published from preview site.", b.Html)
        ' After un-publishing, the preview service gives an empty string, so its cache no longer
        ' holds the old text.
        Assert.Equal("", Content(PreviewService, p.box))
    End Sub

    <Fact>
    Public Sub WebSiteLinksClearContentCaches()
        Dim p = Publish(Unique("<p>") & "</p>", 6, 10)
        ' Both calls fill each service's cache before the text changes.
        Content(PreviewService, p.box) : Content(ProductionService, p.box)
        SetText(p.item, "<p>new</p>")
        Dim b = AdminSiteTests.SignInAdmin()
        b.Post(b.LinkTarget(Site().site_name))
        b.Post(b.NameOf_("WebSite1$lnkEdit"))
        ' Each link clears one service's cache; the assertions after the loop show both services
        ' then read the new text.
        For Each link In {"lnk_svc_prev_content", "lnk_svc_prod_content"}
            b.Post(b.NameOf_(link))
            Assert.Contains("Content cache has been cleared for this site.", b.Html)
        Next
        Assert.Equal("<p>new</p>", Content(PreviewService, p.box))
        Assert.Equal("<p>new</p>", Content(ProductionService, p.box))
    End Sub

    <Fact>
    Public Sub ImageStoreIsCleared()
        Dim box = PublishImage(6, 10).box
        For Each service In {(PreviewService, "preview"), (ProductionService, "production")}
            ' Fetching a resized image is what puts a file into that service's image store.
            ImageSize(Regex.Match(Content(service.Item1, box), "src=""([^""]*)""").Groups(1).Value)
            Assert.NotEmpty(Directory.GetFiles($"{RunFolder}/{service.Item2}/IMAGESTORE"))
            ' match=* with a valid token clears the whole store.
            Assert.Equal("OK", Text($"{service.Item1}?match=*&pwd={Token}"))
            Assert.Empty(Directory.GetFiles($"{RunFolder}/{service.Item2}/IMAGESTORE"))
        Next
    End Sub

    <Fact>
    Public Sub ProductionServesConcurrentRequests()
        ' Eight containers, each published and deployed, so production has eight boxes to deliver.
        Dim boxes = Enumerable.Range(0, 8).Select(Function(i) PublishImage(6, 10).box).ToArray()
        ' one call first: under Mono, calls that reach svcms together before its host is open can hang
        Content(ProductionService, boxes(0))
        ' The store is emptied so every image request must resize again.
        Assert.Equal("OK", Text($"{ProductionService}?match=*&pwd={Token}"))
        Dim requests As New List(Of (url As String, box As Integer))
        For Each box As Integer In boxes
            ' Each box's cached content is cleared, so the simultaneous cms requests all miss the
            ' cache.
            Assert.Equal("OK", Text($"{ProductionService}cms/?rtype=clear&box_id={box}&pwd={Token}"))
            requests.Add(($"{ProductionService}cms/?rtype=cms&box_id={box}", box))
            ' Image requests carry box 0, so only their status is checked.
            requests.Add((Regex.Match(Delivered(ProductionService, box), "src=""([^""]*)""").Groups(1).Value, 0))
        Next
        ' Raising the per-host limit to the request count lets all sixteen requests be in flight
        ' together instead of queueing.
        ServicePointManager.FindServicePoint(New Uri(ProductionService)).ConnectionLimit = requests.Count
        Using client As New HttpClient()
            ' WhenAll keeps the input order, so answers(i) belongs to requests(i).
            Dim answers = Threading.Tasks.Task.WhenAll(requests.Select(Function(r) client.GetAsync(r.url))).Result
            For i As Integer = 0 To requests.Count - 1
                Assert.Equal(HttpStatusCode.OK, answers(i).StatusCode)
                If requests(i).box > 0 Then Assert.StartsWith($"<p>{requests(i).box}</p><img src=", answers(i).Content.ReadAsStringAsync().Result)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SvcmsAnswersIcmsClient()
        Dim box = PublishImage(6).box
        ' The admin's own cms.svc endpoint; the large message size leaves room for whole image
        ' byte arrays.
        Dim client As New sv_cms.IcmsClient(New BasicHttpBinding With {.MaxReceivedMessageSize = 10000000}, New EndpointAddress(Browser.AdminUrl & "cms.svc"))
        Dim err As String = "", w, h As Integer
        ' Single also asserts the container holds exactly one item.
        Dim item = client.DeliverContent(box, 0, err).Single()
        ' Unlike the HTTP content services, this call keeps the stored relative src.
        Assert.Equal($"<p>{box}</p><img src=""/BXCMS_ContentFolder/{box}/pic.png"" width=""50"" height=""25"" />", item.content_text)
        Assert.Equal($"{PreviewService.TrimEnd("/"c)}/?file={RunFolder}/admin/BXCMS_ContentFolder/", item.path_new)
        Assert.Equal(File.ReadAllBytes(ImagePath(box)), client.GetByteArray(ImagePath(box), err))
        ' A height of 0 still gives 50x25 from the 200x100 file, so the ratio decides the missing
        ' side.
        Using img = Drawing.Image.FromStream(New MemoryStream(client.GetImageByteArrayWithResize(ImagePath(box), 50, 0, False, False, ".png", w, h, err, Nothing, False)))
            Assert.Equal(New Drawing.Size(50, 25), img.Size)
        End Using
        client.Close()
    End Sub

    <Fact>
    Public Sub ContentServiceErrors()
        ' The cases are, in order: no box, a non-numeric box, an unknown request type, clear
        ' without a token, a wrong token, and a valid token with a box_url that is not an address.
        Dim cases = {("rtype=cms", "Error: missing parameters"),
                     ("rtype=cms&box_id=x1", "Error: invalid parameters"),
                     ("rtype=list&box_id=1", "Error: request type is not recognized"),
                     ("rtype=clear&box_id=1", "Error: missing token parameter"),
                     ("rtype=clear&box_id=1&pwd=" & WrongToken, "Access denied"),
                     ("rtype=clear&box_id=1&box_url=nowhere&pwd=" & Token, "Invalid URL")}
        For Each c In cases
            Assert.Equal(c.Item2, Text($"{PreviewService}cms/?{c.Item1}"))
        Next
    End Sub

    <Fact>
    Public Sub RootPageErrors()
        Assert.Equal("Error: missing token parameter", Text(PreviewService & "?match=*"))
        Assert.Equal("Access denied", Text($"{PreviewService}?match=*&pwd={WrongToken}"))
        ' No query at all gives 200 with an empty body.
        Dim bare = Fetch(PreviewService)
        Assert.Equal(HttpStatusCode.OK, bare.StatusCode)
        Assert.Equal("", bare.Content.ReadAsStringAsync().Result)
        ' A configuration file in the admin folder and a PNG outside the run folder are both
        ' answered 404 with an empty body.
        For Each refused In {$"?file={RunFolder}/admin/web.config", "?file=/usr/lib/system/x.png"}
            Dim r = Fetch(PreviewService & refused)
            Assert.Equal(HttpStatusCode.NotFound, r.StatusCode)
            Assert.Equal("", r.Content.ReadAsStringAsync().Result)
        Next
        For Each service In {PreviewService, ProductionService}
            ' A missing PNG in the admin folder is also 404, but its body names the file.
            Dim r = Fetch($"{service}?file={RunFolder}/admin/none.png")
            Assert.Equal(HttpStatusCode.NotFound, r.StatusCode)
            Assert.Contains("none.png", r.Content.ReadAsStringAsync().Result)
        Next
    End Sub
End Class

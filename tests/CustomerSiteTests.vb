Imports System.Text.RegularExpressions
Imports UtilityLibrary
Imports Tests.Sites

' The example customer site (examples/customer) on the preview and production services: the page
' default.aspx?box_id=N shows container N through BXCMSCLIENT.CMS.GetContent.
Public Class CustomerSiteTests
    ''' <summary>
    ''' Fetches the page through Text and returns the first group. That group captures everything
    ''' from the content div up to the last closing div before &lt;/body&gt;, because the match is
    ''' greedy and Singleline lets the dot cross newlines. When nothing matches, Groups(1).Value is
    ''' an empty string, so "" means either no content or no such markup. pwd is appended raw, so
    ''' callers pass the whole "&amp;pwd=..." part.
    ''' </summary>
    Private Shared Function Page(site As String, box As Integer, Optional pwd As String = "") As String
        Return Regex.Match(Text($"{site}default.aspx?box_id={box}{pwd}"), "<div id=""content"">(.*)</div>\s*</body>", RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The clear the CMS sends to a content service for a container of the site.</summary>
    Private Shared Function Clear(box As Integer, Optional box_url As String = "") As String
        ' box_url goes into the query without escaping, so a URL such as "...default.aspx?lang=en"
        ' keeps its own ? and =. With no box_url the parameter is sent empty.
        Return Text($"{PreviewService}cms/?rtype=clear&box_id={box}&box_url={box_url}&pwd={Token}")
    End Function

    <Fact>
    Public Sub PublishedItemShowsOnPreviewPage()
        ' Action 6 alone puts the item on the preview page only; the production page has no
        ' content, so Page gives "".
        Dim text = Unique("<p>") & "</p>", p = Publish(text, 6)
        Assert.Equal(text, Page(PreviewSite, p.box))
        Assert.Equal("", Page(ProductionSite, p.box))
    End Sub

    <Fact>
    Public Sub DeployedItemShowsOnProductionPage()
        ' The extra action 10 is what makes the item appear on the production page.
        Dim text = Unique("<p>") & "</p>", p = Publish(text, 6, 10)
        Assert.Equal(text, Page(ProductionSite, p.box))
    End Sub

    <Fact>
    Public Sub NewTextShowsOnlyAfterTheClear()
        Dim text = Unique("<p>") & "</p>", p = Publish(text, 6)
        Assert.Equal(text, Page(PreviewSite, p.box))
        SetText(p.item, "<p>new</p>")
        ' The page keeps showing the old text after SetText until a clear for the container
        ' answers "OK".
        Assert.Equal(text, Page(PreviewSite, p.box))
        Assert.Equal("OK", Clear(p.box, PreviewSite & "default.aspx"))
        Assert.Equal("<p>new</p>", Page(PreviewSite, p.box))
        SetText(p.item, "<p>newer</p>")
        ' A box_url that carries a query string also clears the container for the page.
        Assert.Equal("OK", Clear(p.box, PreviewSite & "default.aspx?lang=en"))
        Assert.Equal("<p>newer</p>", Page(PreviewSite, p.box))
    End Sub

    <Fact>
    Public Sub DecryptReadsCryptoCoreToken()
        Dim err As String = ""
        ' Decrypt must invert CryptoCore.Encrypt for both ASCII and non-ASCII text; err is not
        ' inspected here.
        Assert.Equal("bxcms-service-token", BXCMSCLIENT.CMS.Decrypt(CryptoCore.Encrypt("bxcms-service-token", err, Nothing)))
        Assert.Equal("jeton-héllo", BXCMSCLIENT.CMS.Decrypt(CryptoCore.Encrypt("jeton-héllo", err, Nothing)))
    End Sub

    <Fact>
    Public Sub WrongTokensAreRefused()
        Assert.Null(BXCMSCLIENT.CMS.Decrypt("not a token"))
        Dim text = Unique("<p>") & "</p>", p = Publish(text, 6)
        Assert.Equal(text, Page(PreviewSite, p.box))
        SetText(p.item, "<p>new</p>")
        ' After this clear with no box_url, pages requested with a wrong pwd and with none both
        ' still show the first text.
        Assert.Equal("OK", Clear(p.box))
        Assert.Equal(text, Page(PreviewSite, p.box, "&pwd=" & WrongToken))
        Assert.Equal(text, Page(PreviewSite, p.box))
    End Sub
End Class

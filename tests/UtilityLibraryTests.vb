Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Web.UI.WebControls
Imports UtilityLibrary

Public Class CommonUtilityTests
    <Fact>
    Public Sub ChecksNamesAndAddresses()
        Assert.True(CommonUtility.isAlphaNum("aZ09"))
        Assert.True(CommonUtility.isFileName("a_b-1.png"))
        Assert.True(CommonUtility.isEmail("a.b@example.com"))
    End Sub

    <Fact>
    Public Sub AlphaNumRefusesNeighboursOfTheRangesUnlessListed()
        ' Each string is empty, holds a space, is non-ASCII, or is a character right next to an
        ' ASCII range: "/" and ":" flank the digits, "@" and "[" the capitals, "`" and "{" the
        ' small letters.
        For Each s In {"", "a b", "/", ":", "@", "[", "`", "{", "é"}
            Assert.False(CommonUtility.isAlphaNum(s), s)
        Next
        ' Listed characters are allowed in addition, but a space is still refused when only "-" is
        ' listed.
        Assert.True(CommonUtility.isAlphaNum("a-b_c", {"-", "_"}))
        Assert.False(CommonUtility.isAlphaNum("a-b c", {"-"}))
    End Sub

    <Fact>
    Public Sub RefusesBadEmailsAndFileNames()
        ' Refused: a domain without a dot, no "@" at all, and spaces before the address.
        Assert.False(CommonUtility.isEmail("a@b"))
        Assert.False(CommonUtility.isEmail("plain.example.com"))
        Assert.False(CommonUtility.isEmail("my name a@b.com"))
        For Each s In {"", "a b.png", "a/b.png", "a\b.png", "a:b"}
            Assert.False(CommonUtility.isFileName(s), s)
        Next
    End Sub

    <Fact>
    Public Sub ShortDateFixerAddsTheYearOnlyToShortDates()
        ' The culture is saved and restored in Finally, so later tests on this thread keep theirs
        ' even when an assertion throws; the invariant culture fixes month/day order.
        Dim saved = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' A month/day date gets the current year, a full date is returned unchanged, and text
            ' that is not a date gives "".
            Assert.Equal("3/4/" & Date.Now.Year, CommonUtility.ShortDateFixer("3/4"))
            Assert.Equal("3/4/2020", CommonUtility.ShortDateFixer("3/4/2020"))
            Assert.Equal("", CommonUtility.ShortDateFixer("no date"))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub TransformNonASCIIReplacesAllButLettersAndDigits()
        ' The space, "-", "/", ":", "@" and "é" each become one "_", giving six replacements after
        ' the four kept characters; Nothing gives "".
        Assert.Equal("Az09______", CommonUtility.TransformNonASCIIWithReplace("Az09 -/:@é", "_"))
        Assert.Equal("", CommonUtility.TransformNonASCIIWithReplace(Nothing, "_"))
    End Sub

    <Fact>
    Public Sub FileNameHelpersFlattenThePath()
        ' The path has ":", "\" and "/" each replaced by "_" ("c:\a/b.png" becomes "c__a_b.png"),
        ' then width, height and the four flags are joined with "_"; an empty color adds nothing
        ' and the extension comes last.
        Assert.Equal("c__a_b.png_100_50_True_False_True_False.jpg",
                     CommonUtility.GetEvneriaFileNameForSave("c:\a/b.png", 100, 50, True, False, True, False, "", ".jpg"))
        ' A non-empty color is added as one more "_" part before the extension.
        Assert.Equal("b.png_1_2_False_False_False_True_#fff.png",
                     CommonUtility.GetEvneriaFileNameForSave("b.png", 1, 2, False, False, False, True, "#fff", ".png"))
        ' The shorter overload joins the flattened path, one flag and the extension.
        Assert.Equal("_x_y.png_False.png", CommonUtility.GetEvneriaFileNameForSave("/x/y.png", False, ".png"))
    End Sub
End Class

Public Class CryptoCoreTests
    <Fact>
    Public Sub RoundTrips()
        Dim err As String = ""
        Dim cipher = CryptoCore.Encrypt("hello, 1", err)
        Assert.NotEqual("hello, 1", cipher)
        Assert.Equal("hello, 1", CryptoCore.Decrypt(cipher, err))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub RoundTripsNonAsciiText()
        Dim err As String = ""
        Assert.Equal("héllo €", CryptoCore.Decrypt(CryptoCore.Encrypt("héllo €", err), err))
    End Sub

    <Fact>
    Public Sub AWrongKeyDoesNotGiveThePlainText()
        Dim err As String = ""
        Dim shared_cipher = CryptoCore.Encrypt("secret", err)
        ' This key is used for both encrypting and decrypting; the other key must not give the
        ' plain text back.
        Dim cipher = CryptoCore.Encrypt("secret", err, "0123456789abcdefABCDEFGH")
        Assert.NotEqual("secret", CryptoCore.Decrypt(cipher, err, "fedcba9876543210HGFEDCBA"))
        Assert.Equal("secret", CryptoCore.Decrypt(cipher, err, "0123456789abcdefABCDEFGH"))
        ' a passed key is for that call only
        Assert.Equal(shared_cipher, CryptoCore.Encrypt("secret", err))
        Assert.Equal("secret", CryptoCore.Decrypt(shared_cipher, err))
    End Sub

    <Fact>
    Public Sub BadInputReportsTheError()
        Dim err As String = ""
        ' Text that is not base64 gives Nothing and fills err; a Nothing input to Encrypt does the
        ' same.
        Assert.Null(CryptoCore.Decrypt("not base64!", err))
        Assert.NotEqual("", err)
        err = ""
        Assert.Null(CryptoCore.Encrypt(Nothing, err))
        Assert.NotEqual("", err)
    End Sub
End Class

Public Class GenericComparerTests
    <Fact>
    Public Sub SortsByThePropertyBothWays()
        Dim items As New List(Of ListItem) From {New ListItem("b"), New ListItem("a"), New ListItem("c")}
        ' The property is named by a string, and the same comparer sorts either way by its
        ' direction.
        items.Sort(New GenericComparer(Of ListItem)("Text", SortDirection.Ascending))
        Assert.Equal({"a", "b", "c"}, items.Select(Function(i) i.Text))
        items.Sort(New GenericComparer(Of ListItem)("Text", SortDirection.Descending))
        Assert.Equal({"c", "b", "a"}, items.Select(Function(i) i.Text))
        Dim sites As New List(Of BXCMSObjectUtility.SiteNameList) From {New BXCMSObjectUtility.SiteNameList, New BXCMSObjectUtility.SiteNameList With {.site_name = "b"}}
        sites.Sort(New GenericComparer(Of BXCMSObjectUtility.SiteNameList)("site_name", SortDirection.Ascending))
        ' An item with no name sorts before "b" in ascending order instead of failing the
        ' comparison.
        Assert.Equal({Nothing, "b"}, sites.Select(Function(i) i.site_name))
    End Sub
End Class

Public Class StreamGaloreTests
    Private Shared Function Bytes(hex As String) As Byte()
        ' Turns space-separated hex pairs into a byte array.
        Return hex.Split(" "c).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
    End Function

    Private Shared Function MakeImage(w As Integer, h As Integer) As String
        ' A fresh GUID name keeps concurrent tests from sharing a file; the bitmap is left blank.
        Dim name = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
        Using b As New Bitmap(w, h)
            b.Save(name, Imaging.ImageFormat.Png)
        End Using
        Return name
    End Function

    Private Shared Function Resized(w As Integer, h As Integer, maxW As Integer, maxH As Integer,
                                    Optional pad As Boolean = False, Optional crop As Boolean = False, Optional color As String = Nothing) As Bitmap
        Dim path = MakeImage(w, h)
        Dim iw, ih As Integer, err As String = ""
        ' pad is passed for both padding flags.
        Dim result = StreamGalore.GetImageByteArrayWithResize(path, maxW, maxH, pad, pad, ".png", iw, ih, err, color, crop)
        ' The source file is deleted before the assertion, so a failed resize does not leave it
        ' behind; err becomes the assertion's message.
        File.Delete(path)
        Assert.True(result IsNot Nothing, err)
        Return New Bitmap(New MemoryStream(result))
    End Function

    <Fact>
    Public Sub GivesTheMimeTypeFromTheResource()
        ' The extension lookup ignores case, GetMIMEType takes the extension from a full path, and
        ' an unknown extension gives "application/octet-stream".
        Assert.Equal("image/png", StreamGalore.GetMIMETypeFromExtension(".PNG"))
        Assert.Equal("text/css", StreamGalore.GetMIMETypeFromExtension(".css"))
        Assert.Equal("image/jpeg", StreamGalore.GetMIMEType("/x/a.JPG"))
        Assert.Equal("application/octet-stream", StreamGalore.GetMIMETypeFromExtension(".nope"))
    End Sub

    <Fact>
    Public Sub ChecksImageSignatures()
        Dim err As String = "", s As String = ""
        Assert.True(StreamGalore.isValidImage("a.png", Bytes("89 50 4E 47 0D 0A"), err, s))
        ' s receives the leading bytes that matched, as space-separated upper-case hex pairs.
        Assert.Equal("89 50 4E 47", s)
        Assert.True(StreamGalore.isValidImage("a.GIF", Bytes("47 49 46 38 39 61"), err, s))
        Assert.True(StreamGalore.isValidImage("a.jpg", Bytes("FF D8 FF DB"), err, s))
        Assert.True(StreamGalore.isValidImage("a.jpeg", Bytes("FF D8 FF E0 00 10 4A 46 49 46 00 01"), err, s))
        Assert.True(StreamGalore.isValidImage("a.tif", Bytes("4D 4D 00 2A"), err, s))
        Assert.True(StreamGalore.isValidImage("a.bmp", Bytes("42 4D"), err, s))
        ' The bytes of another listed type are refused under ".png", and only the last extension
        ' counts, so "a.png.txt" is refused as well.
        Assert.False(StreamGalore.isValidImage("a.png", Bytes("47 49 46 38"), err, s))
        Assert.False(StreamGalore.isValidImage("a.png.txt", Bytes("89 50 4E 47"), err, s))
        Assert.True(StreamGalore.isValidImageExtension("a.PNG"))
        Assert.False(StreamGalore.isValidImageExtension("a.png.aspx"))
    End Sub

    <Fact>
    Public Sub RefusesShortBuffersAndNamesWithoutExtension()
        Dim err As String = "", s As String = ""
        ' A buffer shorter than the expected signature is refused without filling err.
        Assert.False(StreamGalore.isValidImage("a.gif", Bytes("47 49 46"), err, s))
        Assert.False(StreamGalore.isValidImage("a.jpg", Bytes("FF D8 FF E0 00 10"), err, s))
        Assert.Equal("", err)
        ' A name without a dot is refused and reported as "no file extension".
        Assert.False(StreamGalore.isValidImage("png", Bytes("89 50 4E 47"), err, s))
        Assert.Equal("no file extension", err)
    End Sub

    <Fact>
    Public Sub ResizesWithinTheLimitsKeepingTheRatio()
        ' The image is scaled by the largest factor that fits both limits: 200x100 into 100x100
        ' uses 0.5 and gives 100x50; the 40x20 image is not enlarged.
        Assert.Equal(New Size(100, 50), Resized(200, 100, 100, 100).Size)
        Assert.Equal(New Size(50, 100), Resized(100, 200, 100, 100).Size)
        Assert.Equal(New Size(40, 20), Resized(40, 20, 100, 100).Size)
    End Sub

    <Fact>
    Public Sub PadsAndCropsToTheFullBox()
        ' Padding fills the whole 100x100 box with the given color around the 50x100 image.
        Dim padded = Resized(100, 200, 100, 100, True, color:="#FF0000")
        Assert.Equal(New Size(100, 100), padded.Size)
        Dim corner = padded.GetPixel(0, 0)
        ' The corner is padding: alpha 127 with no green or blue, while red is allowed a small
        ' range.
        Assert.Equal({127, 0, 0}, {CInt(corner.A), CInt(corner.G), CInt(corner.B)})
        Assert.InRange(corner.R, 250, 255)
        ' Cropping fills the 50x50 box exactly instead of keeping the 2:1 ratio.
        Assert.Equal(New Size(50, 50), Resized(200, 100, 50, 50, crop:=True).Size)
    End Sub

    <Fact>
    Public Sub ResizeReadsAPassedStreamAndEncodesByExtension()
        Dim path = MakeImage(30, 60)
        Dim strm As Stream = File.OpenRead(path)
        Dim iw, ih As Integer, err As String = "", s As String = ""
        ' The passed stream is read instead of the named file; "jpg" without a dot still encodes
        ' JPEG, and 30x60 into 10x10 gives 5x10.
        Dim result = StreamGalore.GetImageByteArrayWithResize("missing.png", 10, 10, False, False, "jpg", iw, ih, err, Nothing, False, strm)
        File.Delete(path)
        ' The method sets the caller's stream variable to Nothing, so it must not be used
        ' afterwards.
        Assert.Null(strm)
        Assert.True(StreamGalore.isValidImage("a.jpg", result, err, s))
        Assert.Equal(New Size(5, 10), New Bitmap(New MemoryStream(result)).Size)
        ' Without a stream, a missing file gives Nothing and fills err.
        Assert.Null(StreamGalore.GetImageByteArrayWithResize("/nowhere/missing.png", 10, 10, False, False, "png", iw, ih, err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub SavesCopiesAndDeletesFiles()
        Dim err As String = ""
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim f = Function(name As String) Path.Combine(dir, name)
        ' 70000 bytes with values cycling 0 to 250, so any misplaced block in a copy would change
        ' the compared bytes.
        Dim big = Enumerable.Range(0, 70000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Try
            ' The overload given the folder creates it; the next call, which has no folder
            ' argument, only works because dir exists by then.
            Assert.True(StreamGalore.SaveFileFromByteArray(f("big"), big, dir, err))
            Assert.True(StreamGalore.SaveFileFromByteArray(f("small"), {1, 2, 3}, err))
            ' The target's sub folder is made by the copy.
            Assert.True(StreamGalore.CopyFileWithFolder(f("big"), f("sub/big"), f("sub"), err))
            Assert.True(StreamGalore.CopyLargeFile(New FileInfo(f("small")), f("copy"), err))
            Assert.Equal(big, StreamGalore.GetByteArray(f("sub/big"), err))
            Assert.Equal(New Byte() {1, 2, 3}, StreamGalore.GetByteArray(f("copy"), err))

            ' Copying a missing file still reports True but creates nothing.
            Assert.True(StreamGalore.CopyLargeFile(New FileInfo(f("none")), f("none2"), err))
            Assert.False(StreamGalore.isFileExists(f("none2")))
            Assert.True(StreamGalore.DeleteFile(f("copy"), err))
            ' Deleting a file that is already gone also counts as success.
            Assert.True(StreamGalore.DeleteFile(f("copy"), err))
            Assert.False(StreamGalore.isFileExists(f("copy")))
            ' Only files directly in dir are removed; the file in sub stays.
            Assert.True(StreamGalore.DeleteAllFilesFromFolder(dir, err))
            Assert.Empty(Directory.GetFiles(dir))
            Assert.True(File.Exists(f("sub/big")))
        Finally
            ' Recursive, so the sub folder goes too.
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FileErrorsAreReported()
        Dim err As String = ""
        ' The GUID folder is never made, so saving fails and err is filled.
        Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "a.bin")
        Assert.False(StreamGalore.SaveFileFromByteArray(missing, {1}, err))
        Assert.NotEqual("", err)
        err = ""
        Assert.Null(StreamGalore.GetByteArray(missing, err))
        Assert.NotEqual("", err)
    End Sub
End Class

Public Class WebHelperTests
    Private Shared Function Texts(lb As ListBox, Optional selectedOnly As Boolean = False) As String
        ' Joins the item texts with commas, optionally only the selected ones.
        Return String.Join(",", lb.Items.Cast(Of ListItem)().Where(Function(i) Not selectedOnly OrElse i.Selected).Select(Function(i) i.Text))
    End Function

    Private Shared ReadOnly Data As New List(Of ListItem) From {New ListItem("one", "1"), New ListItem("two", "2"), New ListItem("three", "3")}

    <Fact>
    Public Sub SendHTTPRequestGivesTheStatusEachTime()
        Dim err As String = ""
        For i As Integer = 1 To 3
            ' Repeated, so each call, not just the first, reports 200.
            Assert.Equal(200, WebHelper.SendHTTPRequest(Browser.AdminUrl & "login.aspx", err))
        Next
    End Sub

    <Fact>
    Public Sub BindsAListWithADefaultEntry()
        Dim lb As New ListBox
        ' The default entry with value "0" comes first and is selected, since no value to select
        ' is given.
        WebHelper.BindDataList(lb, "Value", "Text", "", "0", "(none)", Data)
        Assert.Equal("(none),one,two,three", Texts(lb))
        Assert.Equal(0, lb.SelectedIndex)
    End Sub

    <Fact>
    Public Sub SelectsTheGivenValues()
        Dim lb As New ListBox
        WebHelper.BindDataList(lb, "Value", "Text", "2", lst:=Data)
        Assert.Equal("two", lb.SelectedItem.Text)
        ' A value absent from the list leaves the current selection as it is.
        WebHelper.SingleListSetValue(lb, "9")
        Assert.Equal("two", lb.SelectedItem.Text)

        Dim multi As New ListBox With {.SelectionMode = ListSelectionMode.Multiple}
        ' The delimited values select several items at once.
        WebHelper.BindDataList(multi, "Value", "Text", "1,3", lst:=Data, delim_:=",")
        Assert.Equal("one,three", Texts(multi, True))
        ' Adds "2" to the selection rather than replacing it.
        WebHelper.MultipleListSetValue(multi, "2", ",")
        Assert.Equal("one,two,three", Texts(multi, True))
    End Sub

    <Fact>
    Public Sub TogglesSelectedItemsIntoASortedList()
        Dim src As New ListBox With {.SelectionMode = ListSelectionMode.Multiple}
        Dim dest As New ListBox
        src.Items.AddRange({New ListItem("c"), New ListItem("b") With {.Selected = True}, New ListItem("a") With {.Selected = True}})
        dest.Items.Add("z")
        ' The selected items move from src to dest, dest comes out sorted by text, and the moved
        ' items are no longer selected.
        WebHelper.ToggleListItem(src, dest)
        Assert.Equal("c", Texts(src))
        Assert.Equal("a,b,z", Texts(dest))
        Assert.Equal("", Texts(dest, True))

        src.Items(0).Selected = True
        ' With False the moved item stays selected in dest.
        WebHelper.ToggleListItem(src, dest, False)
        Assert.Equal("", Texts(src))
        Assert.Equal("c", Texts(dest, True))
    End Sub
End Class

Public Class MailerTests
    ' Mono's SmtpClient takes only the network settings of the config (host 127.0.0.1, port 2525), so a
    ' small SMTP listener here receives the mail.
    Private Shared Function Receive(listener As Net.Sockets.TcpListener) As String
        ' Serves one connection and returns everything the client sent.
        Using client = listener.AcceptTcpClient(), stream = client.GetStream()
            Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim mail As New System.Text.StringBuilder
            ' The greeting goes first, since an SMTP client waits for it before its first command.
            writer.WriteLine("220 test")
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                mail.AppendLine(line)
                ' After DATA the message lines are read until the lone "." that ends them.
                If line.StartsWith("DATA") Then
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                        mail.AppendLine(line)
                    Loop Until line Is Nothing OrElse line = "."
                    writer.WriteLine("250 ok")
                ElseIf line.StartsWith("QUIT") Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Every other command is simply accepted.
                    writer.WriteLine("250 ok")
                End If
            Loop
            Return mail.ToString()
        End Using
    End Function

    <Fact>
    Public Sub SendsTheMailAsConfigured()
        ' The port must match the configured 2525, and the listener is started before sending so
        ' the connection is not refused.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 2525)
        listener.Start()
        Try
            ' Received on another task, because sending blocks until this listener answers.
            Dim received = Threading.Tasks.Task.Run(Function() Receive(listener))
            Dim err As String = ""
            ' "to" and "from" are joined with the domain into addresses, as the assertions below
            ' show; the two-byte stream goes as the attachment note.txt.
            Assert.True(Mailer.SendExchangeMail("Greeting", "<b>hi</b>", "to", "", "from", "example.com", err,
                                                New MemoryStream(New Byte() {65, 66}), "note.txt"), err)
            Dim mail = received.Result
            Assert.Contains("RCPT TO:<to@example.com>", mail)
            Assert.Contains("from@example.com", mail)
            Assert.Contains("Subject: Greeting", mail)
            Assert.Contains("note.txt", mail)
        Finally
            ' Stopped in Finally so the port is freed even when the test fails.
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ABadAddressReportsTheError()
        Dim err As String = ""
        ' An address with a space fails before sending and fills err.
        Assert.False(Mailer.SendExchangeMail("s", "b", "a b", "", "from", "example.com", err))
        Assert.NotEqual("", err)
    End Sub
End Class

Public Class MyX509ValidatorTests
    ' A self-signed certificate (CN=test): no trusted chain leads to it.
    Const SelfSigned As String = "MIIBdzCCASGgAwIBAgIUd74jmO2ckPrXZkeQchMYS6ZkZbMwDQYJKoZIhvcNAQELBQAwDzENMAsGA1UEAwwEdGVzdDAgFw0yNjEyMTUyMTEwMTBaGA8yMTI2MTEyMTIxMTAxMFowDzENMAsGA1UEAwwEdGVzdDBcMA0GCSqGSIb3DQEBAQUAA0sAMEgCQQCcRpMYCtVRNNFMdM7KCXO8M+fyYyRBeRnJS2s6KypxV3i3S7K+hhzvVZ1zT+uZV7D7ibuUqEWMDj0z6ia3TCjxAgMBAAGjUzBRMB0GA1UdDgQWBBQ/VdeZXswsMeEu28T+qGhHr9eHozAfBgNVHSMEGDAWgBQ/VdeZXswsMeEu28T+qGhHr9eHozAPBgNVHRMBAf8EBTADAQH/MA0GCSqGSIb3DQEBCwUAA0EAM+VDN5x9VFrUiQp6ky0ZG8DU2xlsvtVB/5LkwGP0QaxWQk8ejk7Qf0whhYwrzd6Xiz7qVmkwlFao7PntvK8Sqw=="

    <Fact>
    Public Sub RefusesACertificateWithoutATrustedChain()
        Dim cert As New Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(SelfSigned))
        ' Any exception type counts, as long as validation throws.
        Assert.ThrowsAny(Of Exception)(Sub() Call New MyX509Validator().Validate(cert))
    End Sub
End Class

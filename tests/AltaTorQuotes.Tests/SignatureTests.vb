Imports System.IO
Imports System.Web
Imports SignatureType = AltaTor.Quotes.Data.Signature.eSignatureType
Imports MailerType = AltaTor.Quotes.Data.Signature.eMailerType
Imports Xunit

''' <summary>
''' Making, reading, changing and removing signatures, and the three mail programs.
''' </summary>
Public Class SignatureTests
    Inherits RegistryTest

    Private Const CQuote As String = "Be kind - Anon"
    ''' <summary>
    ''' The HTML template holds the insert tag HTML-encoded, while the text template holds it as is;
    ''' in both the tag marks where the quote goes.
    ''' </summary>
    Private ReadOnly mHtm As String = "<B>Hi</B><BR>" & HttpUtility.HtmlEncode(Data.Signature.CInsertQuoteTag)
    Private ReadOnly mTxt As String = "Hi" & vbCrLf & Data.Signature.CInsertQuoteTag
    Private ReadOnly mSignature As New Data.Signature
    Private ReadOnly mName As String

    Public Sub New()
        ' The shared signature folder is created and its top-most new folder is deleted after the
        ' test; the program's Signatures folder, which the tests write into, is marked for
        ' deletion.
        Created(SignatureFolder)
        Made(ProgramFolder("Signatures"))
        ' mName is a path without an extension, to which .HTM, .TXT and .RTF are added below.
        mName = mSignature.DefaultDirectory & "\sig"
    End Sub

    <Fact>
    Public Sub AddWritesTheFilesAndKeepsTheTemplates()
        ' Add returns the 1-based index of the new signature.
        Dim Index As Integer = mSignature.Add(mName, mHtm, mTxt, CQuote)
        Assert.Equal(1, mSignature.Count)
        Assert.Equal(1, Index)
        Assert.Equal("sig", mSignature.Name(Index))
        Assert.True(mSignature.Exists("sig"))
        Assert.Equal(mSignature.DefaultDirectory, ProgramFolder("Signatures"))
        Assert.Equal(mName & ".TXT", mSignature.File(SignatureType.TXT, Index))
        ' No quote file is linked until one is set, so QuoteFile reads empty.
        Assert.Equal("", mSignature.QuoteFile(Index))
        ' The quote Be kind - Anon is split at the dash into text and author, each on its own line
        ' in place of the tag.
        Assert.Equal("Hi" & vbCrLf & "Be kind" & vbCrLf & "Anon", File.ReadAllText(mName & ".TXT"))
        ' Read without a quote returns the stored template with its tag; with a quote it returns
        ' the filled text, the same as the file holds.
        Assert.Equal(mTxt, mSignature.Read(SignatureType.TXT, Index))
        Assert.Equal("Hi" & vbCrLf & "Be kind" & vbCrLf & "Anon", mSignature.Read(SignatureType.TXT, Index, CQuote))
    End Sub

    <Fact>
    Public Sub TheHtmFileBreaksTheQuoteAndTheRtfFileComesFromTheTextTemplate()
        mSignature.Add(mName, mHtm, mTxt, CQuote)
        ' In HTML the split lines are joined with <BR> instead of a line break, and the encoded
        ' tag is replaced.
        Assert.Equal("<B>Hi</B><BR>Be kind<BR>Anon", File.ReadAllText(mName & ".HTM"))
        Assert.Equal(File.ReadAllText(mName & ".HTM"), mSignature.Read(SignatureType.HTM, 1, CQuote))
        Dim Rtf As String = File.ReadAllText(mName & ".RTF")
        Assert.StartsWith("{\rtf1", Rtf)
        ' The RTF holds the text template's lines joined by \par, not the HTML markup.
        Assert.Contains("Hi\par Be kind\par Anon", Rtf)
        Assert.Equal(Rtf, mSignature.Read(SignatureType.RTF, 1, CQuote))
    End Sub

    <Fact>
    Public Sub ChangeQuoteAndSaveRewriteTheFiles()
        Dim Index As Integer = mSignature.Add(mName, mHtm, mTxt, CQuote)
        ' ChangeQuote refills the kept templates; Smile has no dash, so it stays on one line with
        ' no author.
        mSignature.ChangeQuote(Index, "Smile")
        Assert.Equal("Hi" & vbCrLf & "Smile", File.ReadAllText(mName & ".TXT"))
        ' Save replaces both templates and the quote at once.
        mSignature.Save(Index, "<I>" & HttpUtility.HtmlEncode(Data.Signature.CInsertQuoteTag) & "</I>", "Bye " & Data.Signature.CInsertQuoteTag, "Wave")
        Assert.Equal("<I>Wave</I>", File.ReadAllText(mName & ".HTM"))
        ' Read of TXT returns the new template with its tag, not the filled text.
        Assert.Equal("Bye " & Data.Signature.CInsertQuoteTag, mSignature.Read(SignatureType.TXT, Index))
    End Sub

    <Fact>
    Public Sub ALinkedQuoteFileOverridesTheQuote()
        Dim Index As Integer = mSignature.Add(mName, mHtm, mTxt, CQuote)
        Dim Linked As String = Made(ProgramFolder("files/linked.txt"))
        File.WriteAllText(Linked, "Linked - Author" & vbCrLf)
        ' Once a quote file is linked, the quote passed to ChangeQuote is not what fills the
        ' signature; the file's only line, Linked - Author, is used instead.
        mSignature.QuoteFile(Index) = Linked
        mSignature.ChangeQuote(Index, "Ignored")
        Assert.Equal("Hi" & vbCrLf & "Linked" & vbCrLf & "Author", File.ReadAllText(mName & ".TXT"))
    End Sub

    <Fact>
    Public Sub RemoveDeletesOneAndRemoveAllTheRest()
        mSignature.Add(mName, mHtm, mTxt, CQuote)
        mSignature.Add(mSignature.DefaultDirectory & "\two", mHtm, mTxt, CQuote)
        ' The name is captured before removal because the indexes shift: afterwards whatever is at
        ' index 1 must have another name.
        Dim Removed As String = mSignature.Name(1)
        Dim Kept As String = mSignature.File(SignatureType.TXT, 2)
        mSignature.Remove(1)
        Assert.False(File.Exists(mSignature.DefaultDirectory & "\" & Removed & ".HTM"))
        Assert.NotEqual(Removed, mSignature.Name(1))
        mSignature.RemoveAll()
        Assert.Equal(0, mSignature.Count)
        ' RemoveAll also deletes the files of the signatures it removes, as the kept TXT path
        ' shows.
        Assert.False(File.Exists(Kept))
    End Sub

    <Fact>
    Public Sub OutlookGetsQOutlookFilesNamedInEveryProfile()
        ' SeedOutlook returns the signatures folder under the seeded AppData; Add with the OUTLOOK
        ' mailer writes its QOutlook files there and stores the name QOutlook in the seeded
        ' profile key.
        Dim OutlookFolder As String = SeedOutlook()
        Assert.Equal(1, mSignature.Add(MailerType.OUTLOOK, mHtm, mTxt, CQuote))
        Assert.Equal("Hi" & vbCrLf & "Be kind" & vbCrLf & "Anon", File.ReadAllText(Path.Combine(OutlookFolder, "QOutlook.TXT")))
        Assert.Equal("QOutlook", Stored(COutlookProfile, "001E0361"))
        Assert.True(mSignature.Exists("QOutlook"))
    End Sub

    <Fact>
    Public Sub RemoveLeavesTheFilesOfOutlooksOwnSignatures()
        ' Created makes the seeded signatures folder so that a signature file of the mail
        ' program's own can be written into it.
        Dim Own As String = Path.Combine(Created(SeedOutlook()), "Mine.txt")
        File.WriteAllText(Own, "Regards")
        Assert.Equal(1, mSignature.Add(MailerType.OUTLOOK, mHtm, mTxt, CQuote))
        ' Mine is listed as signature 1, compared without regard to case.
        Assert.Equal("Mine", mSignature.Name(1), ignoreCase:=True)
        mSignature.Remove(1)
        ' After removing Mine the count is 0, yet Mine.txt is still on disk.
        Assert.Equal(0, mSignature.Count)
        Assert.True(File.Exists(Own))
    End Sub

    <Fact>
    Public Sub OutlooksOwnSignaturesGetTheQuoteBelowThem()
        Dim Own As String = Created(SeedOutlook())
        File.WriteAllText(Path.Combine(Own, "Mine.txt"), "Regards")
        File.WriteAllText(Path.Combine(Own, "Mine.rtf"), "{\rtf1 Regards}")
        mSignature.Add(MailerType.OUTLOOK, mHtm, mTxt, CQuote)
        ' Existing signatures keep their text and get a blank line and then the split quote:
        ' vbCrLf in text, and \par inside the closing brace in RTF.
        Assert.Equal("Regards" & vbCrLf & vbCrLf & "Be kind" & vbCrLf & "Anon", File.ReadAllText(Path.Combine(Own, "Mine.txt")))
        Assert.Equal("{\rtf1 Regards\par\par Be kind\par Anon}", File.ReadAllText(Path.Combine(Own, "Mine.rtf")))
    End Sub

    <Fact>
    Public Sub OutlookExpressGetsTheFilesAndItsIdentityKeys()
        ' SeedOutlookExpress seeds the default identity under whose key the expected values below
        ' are read.
        SeedOutlookExpress()
        Assert.Equal(1, mSignature.Add(MailerType.OUTLOOKEXPRESS, mHtm, mTxt, CQuote))
        Assert.True(File.Exists(Path.Combine(SignatureFolder, "QOutlookExpress.HTM")))
        Assert.Equal(1, Stored(COutlookExpress, "Signature Flags"))
        Assert.Equal("00000000", Stored(COutlookExpress & "\signatures", "Default Signature"))
        Dim Key As String = COutlookExpress & "\signatures\00000000"
        ' Only the end of the stored path is checked, since its folder is SignatureFolder.
        Assert.EndsWith("QOutlookExpress.TXT", CStr(Stored(Key, "file")))
        Assert.Equal("Quotes signature", Stored(Key, "name"))
        Assert.Equal(2, Stored(Key, "type"))
    End Sub

    <Fact>
    Public Sub ThunderbirdGetsThePrefsAndRemoveTakesThemOut()
        ' The profile folder exists but has no user.js, so Add creates one holding the identity's
        ' signature prefs that point at QThunderbird.htm.
        Dim UserJs As String = ThunderbirdUserJs()
        Assert.Equal(1, mSignature.Add(MailerType.THUNDERBIRD, mHtm, mTxt, CQuote))
        Dim Prefs As String = File.ReadAllText(UserJs)
        Assert.Contains("user_pref(""mail.identity.id1.attach_signature"", true);", Prefs)
        Assert.Contains("QThunderbird.htm"");", Prefs)
        Assert.Contains("mail.identity.id1.sig_file-rel", Prefs)
        Assert.True(File.Exists(Path.Combine(SignatureFolder, "QThunderbird.TXT")))
        mSignature.Remove(1)
        ' Here Remove deletes the whole user.js, while the next test shows that other prefs are
        ' kept.
        Assert.False(File.Exists(UserJs))
    End Sub

    <Fact>
    Public Sub RemovingAThunderbirdSignatureKeepsTheOtherPrefs()
        Dim UserJs As String = ThunderbirdUserJs()
        ' A pref written before Add comes back unchanged after Remove, so Remove takes out only
        ' the lines that Add put in.
        File.WriteAllText(UserJs, "user_pref(""mail.check_new_mail"", true);")
        mSignature.Add(MailerType.THUNDERBIRD, mHtm, mTxt, CQuote)
        mSignature.Remove(1)
        Assert.Equal("user_pref(""mail.check_new_mail"", true);", File.ReadAllText(UserJs))
    End Sub

    <Fact>
    Public Sub RemoveAllTakesTheSignatureOutOfEveryThunderbirdProfile()
        ' There are two profiles and only one has a user.js beforehand; after RemoveAll neither
        ' may hold the signature pref, whether its file was deleted or rewritten.
        Dim UserJs() As String = {ThunderbirdUserJs("abc.default"), ThunderbirdUserJs("xyz.work")}
        File.WriteAllText(UserJs(0), "user_pref(""mail.check_new_mail"", true);")
        mSignature.Add(MailerType.THUNDERBIRD, mHtm, mTxt, CQuote)
        mSignature.RemoveAll()
        For Each Prefs As String In UserJs
            Assert.False(File.Exists(Prefs) AndAlso File.ReadAllText(Prefs).Contains("mail.identity.id1.sig_file"))
        Next
    End Sub

    ''' <summary>
    ''' Makes a Thunderbird profile that the hook looks for and returns its user.js.
    ''' </summary>
    Private Function ThunderbirdUserJs(Optional ByVal Profile As String = "quotes.default") As String
        ' The profile goes in the Profiles folder under AppData, and Created has the new folders
        ' deleted after the test.
        Return Path.Combine(Created(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Thunderbird", "Profiles", Profile)), "user.js")
    End Function
End Class

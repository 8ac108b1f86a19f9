' Manages mail signatures as named entries under the Signatures settings key. Each entry holds HTM
' and TXT templates plus the paths of the HTM, TXT and RTF files written from them, with a quote
' put in place of CInsertQuoteTag. SaveHelper does all the writing: it stores a template and its
' file path in the entry, then writes the file with the quote inserted. Except for existing
' Outlook files, RTF content is built from the TXT template by ConvertASCII2RTF. Entries are
' addressed by a 1-based index, which SettingsPointer turns into a key path through the entry's
' name. The mailer-type Add overload connects Outlook, Outlook Express or Thunderbird; ChangeQuote
' and Save rewrite an entry's files, and Remove deletes them along with the entry.
Imports AltaTor.Quotes.Support
Imports System.Web

Namespace Data

Public Class Signature

    ''' <summary>
    ''' TXT and RTF templates hold this text as is, HTM templates hold its HTML-encoded form.
    ''' </summary>
    Public Const CInsertQuoteTag = "<Quote will be inserted here>"
    Private Const SORRY_NOQUOTE = "Sorry no quote today. Visit AltaTor.example."
    ''' <summary>
    ''' Root key for every entry, as "Signatures\&lt;name&gt;", and also the folder name
    ''' DefaultDirectory appends to the application base directory.
    ''' </summary>
    Private Const CSignaturesPath = "Signatures"
    ''' <summary>
    ''' Prefix of the value names holding file paths, giving "FileNameHTM", "FileNameTXT" and
    ''' "FileNameRTF".
    ''' </summary>
    Private Const CSignaturesFileName = "FileName"
    Private Const CQuoteFile = "QuoteFile"
    ''' <summary>
    ''' Base file and entry names used when a mail client gets a new signature; the extension is
    ''' added per type.
    ''' </summary>
    Private Const COutlookSignatureName = "QOutlook"
    Private Const COutlookExpressSignatureName = "QOutlookExpress"
    Private Const CThunderbirdSignatureName = "QThunderbird"
    ''' <summary>
    ''' Value set to "true" on entries taken over from Outlook, so that Remove keeps their files.
    ''' </summary>
    Private Const COutlookFile = "ExistingOutlookFile"
    Private Const CThunderbirdProfile = "ThunderbirdProfile"

    ''' <summary>
    ''' ToString of these values gives "TXT", "HTM" and "RTF", which serve both as file extensions
    ''' and as the value names holding each template.
    ''' </summary>
    Public Enum eSignatureType
        TXT = 0
        HTM = 1
        RTF = 2
    End Enum

    Public Enum eMailerType
        NORMAL = 0
        OUTLOOK = 1
        OUTLOOKEXPRESS = 2
        THUNDERBIRD = 3
    End Enum

    Public Function Add(ByVal SignatureNameFull As String, _
                        ByVal SignatureHTM As String, _
                        ByVal SignatureTXT As String, _
                        ByVal Quote As String) As Integer

        ' Each file path is the given path plus an extension, so SignatureNameFull is expected
        ' without one.
        SaveHelper(SignatureNameFull & "." & eSignatureType.HTM.ToString, eSignatureType.HTM, SignatureHTM, Quote)
        SaveHelper(SignatureNameFull & "." & eSignatureType.TXT.ToString, eSignatureType.TXT, SignatureTXT, Quote)
        SaveHelper(SignatureNameFull & "." & eSignatureType.RTF.ToString, eSignatureType.RTF, ConvertASCII2RTF(SignatureTXT, "tahoma", 0, 10), Quote)
        ' FileNameExPath strips the folder, leaving the same entry name that SaveHelper derived
        ' from each extended path, so Index finds the entry just written.
        Add = Index(FileNameExPath(SignatureNameFull))

    End Function

    Public Function Add(ByVal MailerType As eMailerType, _
                        ByVal SignatureHTM As String, _
                        ByVal SignatureTXT As String, _
                        ByVal Quote As String) As Integer

        Dim SignatureName As String
        Dim Settings As Settings = New Settings

        ' Only the three mail clients have a case. The returned index is that of the entry the
        ' matching Connect helper wrote or reused.
        Select Case MailerType

            Case eMailerType.OUTLOOK
                SignatureName = ConnectOutlook(SignatureHTM, SignatureTXT, Quote)

            Case eMailerType.OUTLOOKEXPRESS
                ' An existing QOutlookExpress entry is reused as is, so its files are not
                ' rewritten here.
                If Not Exists(COutlookExpressSignatureName) Then
                    ConnectOutlookExpress(SignatureHTM, SignatureTXT, Quote)
                End If
                SignatureName = COutlookExpressSignatureName

            Case eMailerType.THUNDERBIRD
                SignatureName = ConnectThunderbird(SignatureHTM, SignatureTXT, Quote)

        End Select

        Add = Index(SignatureName)

    End Function

    Public Readonly Property DefaultDirectory() As String
        Get
            DefaultDirectory = AppDomain.CurrentDomain.BaseDirectory & CSignaturesPath
        End Get
    End Property

    Public Sub ChangeQuote(ByVal Index As Integer, ByVal Quote As String)

        Dim Settings As Settings = New Settings

        ' When a quote file is set, a quote read from it replaces the Quote argument.
        If QuoteFile(Index) <> "" Then
            Dim Quotes As Quotes = New Quotes
            Quote = Quotes.Read(Settings.Read(SettingsPointer(Index), CQuoteFile))
        End If

        ' The templates come from the entry itself, and the files are rewritten at the paths
        ' already stored, so only the quote changes.
        Dim Signature As String = Settings.Read(SettingsPointer(Index), eSignatureType.HTM.ToString)
        Dim SignatureName As String = File(eSignatureType.HTM, Index)
        SaveHelper(SignatureName, eSignatureType.HTM, Signature, Quote)

        Signature = Settings.Read(SettingsPointer(Index), eSignatureType.TXT.ToString)
        SignatureName = File(eSignatureType.TXT, Index)
        SaveHelper(SignatureName, eSignatureType.TXT, Signature, Quote)

        ' The RTF file is built from the TXT template still held in Signature, because RTF content
        ' follows the plain text.
        SignatureName = File(eSignatureType.RTF, Index)
        SaveHelper(SignatureName, eSignatureType.RTF, ConvertASCII2RTF(Signature, "tahoma", 0, 10), Quote)

    End Sub

    Public Function Exists(ByVal SignatureName As String) As Boolean
        Dim Settings As Settings = New Settings
        ' An entry exists when its key "Signatures\<name>" is present; otherwise the function
        ' keeps its default of False.
        If Settings.Exists(CSignaturesPath & "\" & SignatureName) Then Exists = True
    End Function

    Public Sub Save(ByVal Index As Integer, _
                    ByVal SignatureHTM As String, _
                    ByVal SignatureTXT As String, _
                    ByVal Quote As String)

        Dim Settings As Settings = New Settings
        ' As in ChangeQuote, a configured quote file overrides the Quote argument; the new
        ' templates come from the caller.
        If QuoteFile(Index) <> "" Then
            Dim Quotes As Quotes = New Quotes
            Quote = Quotes.Read(Settings.Read(SettingsPointer(Index), CQuoteFile))
        End If

        SaveHelper(File(eSignatureType.HTM, Index), eSignatureType.HTM, SignatureHTM, Quote)
        SaveHelper(File(eSignatureType.TXT, Index), eSignatureType.TXT, SignatureTXT, Quote)
        SaveHelper(File(eSignatureType.RTF, Index), eSignatureType.RTF, ConvertASCII2RTF(SignatureTXT, "tahoma", 0, 10), Quote)

    End Sub

    Default Public Readonly Property Name(ByVal Index As Integer) As String
        Get
            Dim Settings As Settings = New Settings
            ' Indexes run from 1 to Count, as used by every loop here; this name is what
            ' SettingsPointer builds key paths from.
            Name = Settings.Name(CSignaturesPath, Index.ToString)
        End Get
    End Property

    Public Property QuoteFile(ByVal index As Integer) As String
        Get
            Dim Settings As Settings = New Settings
            QuoteFile = Settings.Read(SettingsPointer(index), CQuoteFile)
        End Get
        Set(ByVal Value As String)
            Dim Settings As Settings = New Settings
            Settings.Save(SettingsPointer(index), CQuoteFile, Value)
        End Set
    End Property

    Public ReadOnly Property File(ByVal SignatureType As eSignatureType, ByVal Index As Integer) As String
        Get
            Dim Settings As Settings = New Settings
            ' Reads the path SaveHelper stored, e.g. the "FileNameRTF" value for
            ' eSignatureType.RTF.
            File = Settings.Read(SettingsPointer(Index), CSignaturesFileName & SignatureType.ToString)
        End Get
    End Property

    Public ReadOnly Property File(ByVal SignatureType As eSignatureType, ByVal SignatureName As String) As String
        Get
            Dim Settings As Settings = New Settings
            ' Same lookup addressed by entry name instead of index.
            File = Settings.Read(CSignaturesPath + "\" + SignatureName, CSignaturesFileName + SignatureType.ToString)
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored template with the quote inserted, without touching any file. The quote's
    ''' stored line-break marker becomes "&lt;BR&gt;" for HTM, "\par " for RTF and CRLF for TXT.
    ''' </summary>
    Public Function Read(ByVal SignatureType As eSignatureType, _
                         ByVal Index As Integer, _
                         ByVal Quote As String) As String
        ' Algemene Functie voor Het Uitlezen van Handtekeningen en Invoegen van de Quote

        Dim Settings As New Settings
        Select Case SignatureType
            Case eSignatureType.HTM
                Quote = Quote.Replace(Settings.Read("CRLF"), "<BR>")
                ' The HTM template is searched for the encoded tag, because that is how HTM
                ' templates carry it.
                Read = Settings.Read(SettingsPointer(Index), eSignatureType.HTM.ToString).Replace(HttpUtility.HtmlEncode(CInsertQuoteTag), Quote)
            Case eSignatureType.RTF
                Quote = Quote.Replace(Settings.Read("CRLF"), "\par ")
                ' RTF is rebuilt from the TXT template, matching what SaveHelper writes to the RTF
                ' file.
                Read = ConvertASCII2RTF(Settings.Read(SettingsPointer(Index), eSignatureType.TXT.ToString), "tahoma", 0, 10).Replace(CInsertQuoteTag, Quote)
            Case eSignatureType.TXT
                Quote = Quote.Replace(Settings.Read("CRLF"), vbCrLf)
                Read = Settings.Read(SettingsPointer(Index), eSignatureType.TXT.ToString).Replace(CInsertQuoteTag, Quote)
        End Select

    End Function

    Public Function Read(ByVal SignatureType As eSignatureType, _
                         ByVal Index As Integer) As String

        Dim Settings As New Settings
        Select Case SignatureType
            Case eSignatureType.HTM
                ' Returns the templates with the tag still in place.
                Read = Settings.Read(SettingsPointer(Index), eSignatureType.HTM.ToString)
            Case eSignatureType.RTF
                Read = ConvertASCII2RTF(Settings.Read(SettingsPointer(Index), eSignatureType.TXT.ToString), "tahoma", 0, 10)
            Case eSignatureType.TXT
                Read = Settings.Read(SettingsPointer(Index), eSignatureType.TXT.ToString)
        End Select

    End Function

    Public Sub Remove(ByVal index As Integer)

        Dim Settings As Settings = New Settings
        ' Entries taken over from Outlook keep their files; only their settings entry is deleted
        ' below.
        If Settings.Read(SettingsPointer(index), COutlookFile) <> "true" Then ' Niet Bij Outlook-interactie
            ' Thunderbird entries carry the profile they were attached to, and that profile's
            ' signature is detached first.
            If Settings.Read(SettingsPointer(index), CThunderbirdProfile).Length > 0 Then Settings.RemoveThunderbirdSignature(Settings.Read(SettingsPointer(index), CThunderbirdProfile))
            RemoveHelper(Settings.Read(SettingsPointer(index), CSignaturesFileName & eSignatureType.HTM.ToString))
            RemoveHelper(Settings.Read(SettingsPointer(index), CSignaturesFileName & eSignatureType.TXT.ToString))
            RemoveHelper(Settings.Read(SettingsPointer(index), CSignaturesFileName & eSignatureType.RTF.ToString))
        End If
        ' Deletion comes last: SettingsPointer resolves the index through the entry's name, which
        ' is no longer readable once the entry is gone.
        Settings.Delete(CSignaturesPath, index)
    End Sub

    Public Sub RemoveAll()
        Dim Settings As Settings = New Settings
        Dim I As Integer
        ' The For bound is evaluated once, so the loop runs once per entry present at the start
        ' and removes index 1 each time.
        For I = 1 To Count()
            Remove(1)
        Next
    End Sub

    Public Function Count() As Integer
        Dim Settings As Settings = New Settings
        Count = Settings.Count(CSignaturesPath)
    End Function

    ''' <summary>
    ''' Linear search over indices 1 to Count, ignoring case as the registry does; the first match
    ''' wins and 0 means not found.
    ''' </summary>
    Private Function Index(ByVal Name As String) As Integer
        Dim I As Integer
        For I = 1 To Count()
            If (LCase(Me.Name(I)) = LCase(Name)) Then
                Index = I
                Exit For
            End If
        Next I
    End Function

    Private Sub RemoveHelper(ByVal SignatureName As String)
        If System.IO.File.Exists(SignatureName) Then System.IO.File.Delete(SignatureName)
    End Sub

    ''' <summary>
    ''' Turns an index into the key path, e.g. index 2 named "Contact" gives "Signatures\Contact".
    ''' </summary>
    Private Function SettingsPointer(ByVal index As Integer) As String
        SettingsPointer = CSignaturesPath & "\" & Me.Name(index)
    End Function

    Private Function ConnectOutlook(ByVal SignatureHTM As String, _
                                    ByVal SignatureTXT As String, _
                                    ByVal Quote As String) As String

        ' --- Connect Outlook ---
        ' 0. Controleer of Er al Handtekeningen Bestaan !
        ' 1. Haal de Collectie op met de Verschillende Outlook Handtekeningen
        ' 2. Bereken de Handtekening Naam verkregen uit het Contact Bestand
        ' 3. Achterhaal het FileType en Roep Savehelper(...) op zodat Beide Handtekeningen worden Aangepast aan de Huidige Quote
        ' 4. Indien Er Nog Geen Handtekening Bestaan Open dan de Verkregen Handtekeningen in de Zojuist Aangemaakte Folder Handtekeningen Aangemaakt door Microsoft Outlook
        ' 5. Sla de Handtekeningen op in Hun Outlook Lijst.

        Dim Settings As Settings = New Settings
        Dim Collection As Collection
        Dim Sig As String
        Dim FileName As String ' --- Contact.htm ---
        Dim FileType As String ' --- Extension op Basis van Outlook Signature Folder

        ' Full paths of the signature files Outlook already has; when there are none, a QOutlook
        ' signature is created instead.
        Collection = Settings.OutlookSignatures
        If Collection.Count > 0 Then
            For Each Sig In Collection ' --- Outlook Profiles Signatures ---
                ' One entry per file name without folder, so "Contact.htm", "Contact.txt" and
                ' "Contact.rtf" share the entry "Contact".
                FileName = FileNameExPath(Sig)
                ' A file whose template is already stored under its extension's value name is left
                ' untouched, so repeated connects do not rewrite it.
                If Settings.Read(CSignaturesPath + "\" + FileName, FileNameExtension(Sig)) = "" Then ' --- Handtekening Bestaat Nog Niet ---
                    FileType = FileNameExtension(Sig)
                    If FileType = "htm" Then
                        ' ReadFile adds the tag when the file lacks it, so the quote lands after
                        ' Outlook's own signature text.
                        SaveHelper(Sig, eSignatureType.HTM, ReadFile(Sig, eSignatureType.HTM), Quote)
                    ElseIf FileType = "txt" Then
                        SaveHelper(Sig, eSignatureType.TXT, ReadFile(Sig, eSignatureType.TXT), Quote)
                    ElseIf FileType = "rtf" Then
                        SaveHelper(Sig, eSignatureType.RTF, ReadFile(Sig, eSignatureType.RTF), Quote)
                    End If
                End If
                ' Set on every pass, including files already taken over.
                Settings.Save(CSignaturesPath + "\" + FileName, COutlookFile, "true") ' --- Markeer Handtekening Dient Niet Bewerkt te Worden Bij Verwijderen ! ---
            Next
        Else ' --- Outlook Profile Bevat Geen Handtekeningen ---
            ' Outlook's signature folder may not exist yet when no signature was ever made.
            If Not IO.Directory.Exists(Settings.OutlookSignaturePath) Then IO.Directory.CreateDirectory(Settings.OutlookSignaturePath)
            Sig = Settings.OutlookSignaturePath & COutlookSignatureName & "." & eSignatureType.HTM.ToString
            SaveHelper(Sig, eSignatureType.HTM, SignatureHTM, Quote)
            Sig = Settings.OutlookSignaturePath & COutlookSignatureName & "." & eSignatureType.RTF.ToString
            SaveHelper(Sig, eSignatureType.RTF, ConvertASCII2RTF(SignatureTXT, "tahoma", 0, 10), Quote)
            Sig = Settings.OutlookSignaturePath & COutlookSignatureName & "." & eSignatureType.TXT.ToString
            SaveHelper(Sig, eSignatureType.TXT, SignatureTXT, Quote)
            FileName = COutlookSignatureName
            ' QOutlook becomes Outlook's signature, and its name is returned for the index lookup.
            Settings.SetOutlookSignature(FileName)
        End If
        ' In the loop case this is the entry name of the last file in the collection.
        ConnectOutlook = FileName

    End Function

    Private Sub ConnectOutlookExpress(ByVal SignatureHTM As String, _
                                      ByVal SignatureTXT As String, _
                                      ByVal Quote As String)

        Dim Settings As Settings = New Settings
        ' The folder is created before SaveHelper writes into it.
        If Not IO.Directory.Exists(Settings.DefaultSignaturePath) Then IO.Directory.CreateDirectory(Settings.DefaultSignaturePath)

        Dim SignatureName As String
        SignatureName = Settings.DefaultSignaturePath & COutlookExpressSignatureName & "." & eSignatureType.HTM.ToString
        SaveHelper(SignatureName, eSignatureType.HTM, SignatureHTM, Quote)
        SignatureName = Settings.DefaultSignaturePath & COutlookExpressSignatureName & "." & eSignatureType.RTF.ToString
        SaveHelper(SignatureName, eSignatureType.RTF, ConvertASCII2RTF(SignatureTXT, "tahoma", 0, 10), Quote)
        SignatureName = Settings.DefaultSignaturePath & COutlookExpressSignatureName & "." & eSignatureType.TXT.ToString
        SaveHelper(SignatureName, eSignatureType.TXT, SignatureTXT, Quote)

        ' SignatureName holds the TXT path here, the last one assigned, and this is the path
        ' registered with Outlook Express.
        Settings.SetOutlookExpressSignature(SignatureName)

    End Sub

    Private Function ConnectThunderbird(ByVal SignatureHTM As String, _
                                        ByVal SignatureTXT As String, _
                                        ByVal Quote As String) As String

        Dim Settings As Settings = New Settings
        Dim FileName As String ' --- Volledige FileName Op Basis Van Conter Ip.V. Default Thunderbird Handtekeningnaam ---
        Dim SignatureName As String ' --- Thunderbird Profile Handtekeningnaam ---
        Dim Counter As Integer = 0
        Dim Profile As String

        ' The first profile gets "QThunderbird"; later ones get the counter appended, e.g. the
        ' third profile writes "QThunderbird3.htm".
        For Each Profile In Settings.ThunderbirdProfiles
            Counter += 1
            If Counter = 1 Then ' --- Default Thunderbird Profile Handtekening Naam ---
                FileName = Settings.DefaultSignaturePath & CThunderbirdSignatureName
                SignatureName = CThunderbirdSignatureName
            Else
                FileName = Settings.DefaultSignaturePath & CThunderbirdSignatureName & Counter.ToString
            End If
            ' Each profile points at its own HTM file.
            Settings.SetThunderbirdSignature(Profile, FileName & ".htm")
            ' Each profile is stored under the entry whose files are written for it.
            Settings.Save(CSignaturesPath & "\" & FileNameExPath(FileName), CThunderbirdProfile, Profile)
            SaveHelper(FileName & "." & eSignatureType.HTM.ToString, eSignatureType.HTM, SignatureHTM, Quote)
            SaveHelper(FileName & "." & eSignatureType.RTF.ToString, eSignatureType.RTF, ConvertASCII2RTF(SignatureTXT, "tahoma", 0, 10), Quote)
            SaveHelper(FileName & "." & eSignatureType.TXT.ToString, eSignatureType.TXT, SignatureTXT, Quote)
        Next

        ' Returns the first profile's entry name, so Add reports that entry's index.
        ConnectThunderbird = SignatureName

    End Function

    ''' <summary>
    ''' Returns everything after the last dot, lower-cased, e.g. "C:\john.doe\Contact.htm" gives
    ''' "htm". Without a dot the whole string is returned, lower-cased.
    ''' </summary>
    Private Function FileNameExtension(ByVal SignatureNameFull As String) As String
        On Error Resume Next
        FileNameExtension = SignatureNameFull.Remove(0, SignatureNameFull.LastIndexOf(".") + 1).ToLower
    End Function

    Private Sub SaveHelper(ByVal SignatureNameFull As String, _
                           ByVal SignatureType As eSignatureType, _
                           ByVal Signature As String, _
                           ByVal Quote As String)

        Dim Settings As Settings = New Settings
        ' An empty path writes nothing and stores nothing.
        If SignatureNameFull.Length = 0 Then Exit Sub
        Dim SignatureName As String = FileNameExPath(SignatureNameFull)
        ' The template is stored with the tag still in place, so ChangeQuote and Read can insert
        ' another quote later.
        Settings.Save(CSignaturesPath & "\" & SignatureName, SignatureType.ToString, Signature)
        Settings.Save(CSignaturesPath & "\" & SignatureName, CSignaturesFileName & SignatureType.ToString, SignatureNameFull)
        ' Path keeps the trailing backslash, e.g. "C:\Sigs\Contact.htm" gives "C:\Sigs\".
        If Not IO.Directory.Exists(Path(SignatureNameFull)) Then IO.Directory.CreateDirectory(Path(SignatureNameFull))
        ' False overwrites any existing file; the system ANSI code page is used, as ReadFile reads
        ' it.
        Dim StreamWriter As New IO.StreamWriter(SignatureNameFull, False, System.Text.Encoding.Default)
        Select Case SignatureType
            Case eSignatureType.HTM
                ' HTM templates carry the tag HTML-encoded, as "&lt;Quote will be inserted
                ' here&gt;".
                StreamWriter.Write(Signature.Replace(HttpUtility.HtmlEncode(CInsertQuoteTag), Quote.Replace(Settings.Read("CRLF"), "<BR>")))
            Case eSignatureType.TXT
                ' Stored quotes mark line breaks with the value of the "CRLF" setting, which each
                ' type replaces with its own break.
                StreamWriter.Write(Signature.Replace(CInsertQuoteTag, Quote.Replace(Settings.Read("CRLF"), vbCrLf)))
            Case eSignatureType.RTF
                ' RTF ignores raw line breaks, so the quote breaks with "\par ".
                StreamWriter.Write(Signature.Replace(CInsertQuoteTag, Quote.Replace(Settings.Read("CRLF"), "\par ")))
        End Select
        ' Closing flushes the written text to the file.
        StreamWriter.Close()

    End Sub

    ''' <summary>
    ''' "C:\Sigs\Contact.htm" and "/Sigs/Contact.htm" give "Contact"; only the last dot is cut off.
    ''' </summary>
    Private Function FileNameExPath(ByVal SignatureName As String) As String
        On Error Resume Next
        Dim Position As Integer
        ' Forward slashes are treated as backslashes only for finding the last folder separator.
        FileNameExPath = SignatureName.Remove(0, InStrRev(SignatureName.Replace("/", "\"), "\"))
        Position = InStrRev(FileNameExPath, ".")
        ' Without a dot, InStrRev gives 0 and Remove raises an error; On Error Resume Next then
        ' keeps the name without its folder.
        FileNameExPath = FileNameExPath.Remove(Position - 1, FileNameExPath.Length - Position + 1)
    End Function

    Private Function Path(ByVal SignatureName As String) As String
        On Error Resume Next
        Dim Position As Integer
        ' InStrRev is 1-based, so for "C:\Sigs\x.htm" Position is 9, and Remove starts at 0-based
        ' index 8, just after the backslash.
        Position = InStrRev(SignatureName, "\") + 1
        Path = SignatureName.Remove(Position - 1, SignatureName.Length - Position + 1)
    End Function

    Private Function ReadFile(ByVal SignatureNameFull As String, _
                              ByVal Extension As eSignatureType) As String

        Dim Signature As String = ""
        ' A missing file yields an empty string.
        If System.IO.File.Exists(SignatureNameFull) Then
            ' Read in the system's default ANSI code page, as SaveHelper writes it.
            Dim StreamReader As New System.IO.StreamReader(SignatureNameFull, System.Text.Encoding.Default)
            Signature = StreamReader.ReadToEnd
            Select Case Extension
                Case eSignatureType.HTM
                    ' The tag is added at the end only when it is absent, with two blank lines
                    ' before it so the quote sits below the existing text.
                    If Signature.IndexOf(HttpUtility.HtmlEncode(CInsertQuoteTag)) = -1 Then
                        Signature &= "<BR><BR>" & HttpUtility.HtmlEncode(CInsertQuoteTag)
                    End If
                Case eSignatureType.TXT
                    If Signature.IndexOf(CInsertQuoteTag) = -1 Then
                        Signature &= vbCrLf & vbCrLf & CInsertQuoteTag
                    End If
                Case eSignatureType.RTF
                    If Signature.IndexOf(CInsertQuoteTag) = -1 Then
                        ' The tag goes inside the RTF document, before its closing brace.
                        Signature = Signature.Insert(Signature.LastIndexOf("}"), "\par\par " & CInsertQuoteTag)
                    End If
            End Select
            StreamReader.Close()
        End If
        ReadFile = Signature

    End Function

    Private Function ConvertASCII2RTF(ByVal Data As String, _
                                      Optional ByVal lFont As String = "tahoma", _
                                      Optional ByVal lFontColor As Integer = 0, _
                                      Optional ByVal lFontSize As Integer = 10) As String

        Dim lColor As String
        ' The colour is read as &HBBGGRR, so the low byte is red, e.g. 255 gives "0000FF", which
        ' yields \red255\green0\blue0.
        lColor = Hex(lFontColor)
        If Len(lColor) < 6 Then
            lColor = New String("0", 6 - Len(lColor)) & lColor
        End If
        Dim lFontSizestr As String
        lColor = "\red" & CInt("&H" & Right(lColor, 2)) & "\green" & CInt("&H" & Mid(lColor, 3, 2)) & "\blue" & CInt("&H" & Left(lColor, 2))
        ' RTF sizes are in half-points, so the default of 10 becomes \fs20.
        lFontSizestr = lFontSize * 2
        ' The colour table holds black as entry 0 and the given colour as entry 1, which \cf1
        ' selects for the text.
        ConvertASCII2RTF = "{\rtf1\ansi\deff0\deftab720{\fonttbl{\f0\fswiss\fprq2 " & _
                           lFont & ";}}" & "{\colortbl\red0\green0\blue0;" & lColor & ";}" & _
                           "\deflang1033\pard\plain\f0\fs" & lFontSizestr & "\cf1 "
        ' CRLF pairs become "\par " so the line breaks survive in RTF; the tag contains no RTF
        ' control characters and passes through unchanged for SaveHelper to replace.
        ConvertASCII2RTF = ConvertASCII2RTF & Replace(Data, vbCrLf, "\par ") & vbCrLf
        ConvertASCII2RTF = ConvertASCII2RTF & " \plain\f0\fs20 \tab\par }"

    End Function

End Class
End Namespace

Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Base of the tests that touch the registry or the disk. The keys below are copied aside and
''' dropped before each test and put back after it; what a test names with Made is deleted.
''' </summary>
Public MustInherit Class RegistryTest
    Implements IDisposable

    Private Shared ReadOnly Keys() As String = {"Software\Quotes", "Software\Microsoft", "Identities"}
    Private ReadOnly mSaved As String = Path.Combine(Path.GetTempPath(), "registry-" & Guid.NewGuid.ToString)
    Private ReadOnly mMade As New List(Of String)
    Private mAnswer As Process
    Protected Const COutlookProfile As String = "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles\Outlook\0a0d020000000000c000000000000046"
    Protected Const COutlookExpress As String = "Identities\{1}\Software\Microsoft\Outlook Express\5.0"
    Protected Shared ReadOnly SignatureFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Quotes", "Signatures")

    ''' <summary>
    ''' Mono gives the test runner's domain its folder without the closing separator that a
    ''' program's own domain has and that the library's paths count on.
    ''' </summary>
    Shared Sub New()
        Dim Setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        If Not Setup.ApplicationBase.EndsWith("/") Then Setup.ApplicationBase &= "/"
    End Sub

    Protected Sub New()
        For Each Key As String In Keys
            If Directory.Exists(Folder(Key)) Then CopyFolder(Folder(Key), Path.Combine(mSaved, Key))
            Drop(Key)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mAnswer IsNot Nothing AndAlso Not mAnswer.HasExited Then mAnswer.Kill()
        For Each Made As String In mMade
            If Directory.Exists(Made) Then Directory.Delete(Made, True)
            If File.Exists(Made) Then File.Delete(Made)
        Next
        For Each Key As String In Keys
            Drop(Key)
            If Directory.Exists(Path.Combine(mSaved, Key)) Then CopyFolder(Path.Combine(mSaved, Key), Folder(Key))
        Next
        If Directory.Exists(mSaved) Then Directory.Delete(mSaved, True)
    End Sub

    ''' <summary>
    ''' Names a file or folder for deletion after the test and returns it.
    ''' </summary>
    Protected Function Made(ByVal FullName As String) As String
        mMade.Add(FullName)
        Return FullName
    End Function

    ''' <summary>
    ''' Creates a folder; the top-most one that it had to create is deleted after the test.
    ''' </summary>
    Protected Function Created(ByVal Folder As String) As String
        Dim Missing As String = Folder
        While Not Directory.Exists(Path.GetDirectoryName(Missing))
            Missing = Path.GetDirectoryName(Missing)
        End While
        If Not Directory.Exists(Missing) Then Made(Missing)
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Answers the next message box with the keys given, as a person at the display would.
    ''' </summary>
    Protected Sub Answer(ByVal Keys As String)
        mAnswer = Process.Start("xdotool", "search --sync --onlyvisible --name .* sleep 0.5 windowfocus key " & Keys)
    End Sub

    ''' <summary>
    ''' Whether a message box was shown and answered since Answer.
    ''' </summary>
    Protected Function Answered() As Boolean
        Return mAnswer.WaitForExit(10000) AndAlso mAnswer.ExitCode = 0
    End Function

    Protected Shared Function ProgramFolder(ByVal Name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name)
    End Function

    ''' <summary>
    ''' What Outlook leaves: the AppData shell folder, under a folder with a dot in its name as a
    ''' user's own folder may have, and a mail profile. Returns Outlook's signatures folder.
    ''' </summary>
    Protected Function SeedOutlook() As String
        Dim AppData As String = Made(Path.Combine(Path.GetTempPath(), "john.doe-" & Guid.NewGuid.ToString))
        Seed("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", "AppData", AppData)
        Seed(COutlookProfile, Nothing, Nothing)
        Return Path.Combine(AppData, "Microsoft", "Signatures")
    End Function

    ''' <summary>
    ''' What Outlook Express leaves: the default identity and its signatures key.
    ''' </summary>
    Protected Shared Sub SeedOutlookExpress()
        Seed("Identities", "Default User ID", "{1}")
        Seed(COutlookExpress & "\signatures", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Writes a value as the mail program or Windows would have left it.
    ''' </summary>
    Protected Shared Sub Seed(ByVal Key As String, ByVal Name As String, ByVal Value As Object)
        Using Seeded As RegistryKey = Registry.CurrentUser.CreateSubKey(Key)
            If Name IsNot Nothing Then Seeded.SetValue(Name, Value)
            Seeded.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Reads a value afresh; Nothing when the key or the value is missing.
    ''' </summary>
    Protected Shared Function Stored(ByVal Key As String, ByVal Name As String) As Object
        Using Found As RegistryKey = Registry.CurrentUser.OpenSubKey(Key)
            If Found Is Nothing Then Return Nothing
            Return Found.GetValue(Name)
        End Using
    End Function

    Private Shared Function Folder(ByVal Key As String) As String
        Return Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".mono/registry/CurrentUser", Key.Replace("\", "/").ToLower)
    End Function

    ''' <summary>
    ''' Deletes through Registry itself, which forgets the keys it has loaded.
    ''' </summary>
    Private Shared Sub Drop(ByVal Key As String)
        Using Parent As RegistryKey = Registry.CurrentUser.OpenSubKey(Path.GetDirectoryName(Key.Replace("\", "/")), True)
            If Parent IsNot Nothing Then Parent.DeleteSubKeyTree(Path.GetFileName(Key.Replace("\", "/")), False)
        End Using
    End Sub

    Private Shared Sub CopyFolder(ByVal Source As String, ByVal Target As String)
        Directory.CreateDirectory(Target)
        For Each Name As String In Directory.GetFiles(Source)
            File.Copy(Name, Path.Combine(Target, Path.GetFileName(Name)), True)
        Next
        For Each Name As String In Directory.GetDirectories(Source)
            CopyFolder(Name, Path.Combine(Target, Path.GetFileName(Name)))
        Next
    End Sub

End Class

Imports System.IO
Imports AltaTor.Quotes.Support
Imports Xunit

''' <summary>
''' The Installer after install and after uninstall, started as the setup starts it.
''' </summary>
Public Class InstallerTests
    Inherits RegistryTest

    ''' <summary>
    ''' The uninstall tests expect this folder to be gone after a Yes answer and to still hold its
    ''' wisdom.txt copy after a No answer.
    ''' </summary>
    Private Const CFiles As String = "/altator/quotes/files"
    Private ReadOnly mSettings As New Settings
    Private ReadOnly mSignature As New Data.Signature

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the signature folder is made again before
    ''' every test runs.
    ''' </summary>
    Public Sub New()
        Created(SignatureFolder)
    End Sub

    <Fact>
    Public Sub InstallSavesTheOptionsAndMakesTheSignatures()
        Dim OutlookFolder As String = SeedOutlook()
        SeedOutlookExpress()
        ' Program.Main splits each option at its first equals sign, so "/Startup=1" becomes
        ' Context parameter "Startup" with value "1".
        Setup.Program.Main(New String() {"/Startup=1", "/Windowskey=1", "/AutoUpdate=1", "/Outlook=1", "/OutlookExpress=1"})
        Assert.Equal(New String() {"true", "true", "true"}, New String() {mSettings.Read("AutoRun"), mSettings.Read("HookWindowsQ"), mSettings.Read("AutoUpdate")})
        Assert.True(File.Exists(Path.Combine(OutlookFolder, "QOutlook.HTM")))
        Assert.True(File.Exists(Path.Combine(SignatureFolder, "QOutlookExpress.TXT")))
        ' Two signatures are expected because both Outlook and Outlook Express were seeded and
        ' asked for.
        Assert.Equal(2, mSignature.Count)
    End Sub

    <Fact>
    Public Sub InstallWithoutOptionsTurnsAutoRunOff()
        ' With no arguments the Context gets no parameters, and Install and Commit still run.
        Setup.Program.Main(New String() {})
        Assert.Equal("false", mSettings.Read("AutoRun"))
        Assert.Equal(0, mSignature.Count)
    End Sub

    <Fact>
    Public Sub InstallShowsAnErrorAndGoesOn()
        ' The answer is set before Main runs because the box it answers appears during the
        ' install.
        Answer("Return")
        Setup.Program.Main(New String() {"/Startup=1", "/Outlook=1"})
        Assert.True(Answered())
        ' AutoRun being true shows that the install went on after the Outlook error.
        Assert.Equal("true", mSettings.Read("AutoRun"))
    End Sub

    <Fact>
    Public Sub UninstallAnsweredYesRemovesSignaturesSettingsAndFiles()
        ' Going by the two test names, "Return" answers Yes and "Tab Return" answers No.
        Uninstall("Return")
        Assert.False(Directory.Exists(CFiles))
        Assert.False(File.Exists(Path.Combine(SignatureFolder, "QOutlookExpress.TXT")))
        Assert.Null(Stored("Software\Quotes", "AutoRun"))
    End Sub

    <Fact>
    Public Sub UninstallAnsweredNoKeepsEverything()
        Uninstall("Tab Return")
        Assert.True(File.Exists(Path.Combine(CFiles, "wisdom.txt")))
        Assert.True(File.Exists(Path.Combine(SignatureFolder, "QOutlookExpress.TXT")))
        Assert.Equal("true", Stored("Software\Quotes", "AutoRun"))
    End Sub

    Private Sub Uninstall(ByVal Keys As String)
        SeedOutlookExpress()
        Setup.Program.Main(New String() {"/Startup=1", "/OutlookExpress=1"})
        ' The files folder is filled only after the install, so the uninstall has something to
        ' remove or keep.
        File.Copy(ProgramFolder("files/wisdom.txt"), Path.Combine(Created(CFiles), "wisdom.txt"))
        Answer(Keys)
        ' "/u" makes Program.Main call Uninstall instead of Install and Commit.
        Setup.Program.Main(New String() {"/u"})
        Assert.True(Answered())
    End Sub
End Class

' Configures the Quotes program after setup and optionally removes its data on uninstall. After
' install, it reads the setup's command-line parameters and saves them as settings, can launch the
' installed program, and adds a placeholder signature to the chosen mail clients. After uninstall,
' it can remove signatures, settings and the data folder if the user agrees. Each hook runs the
' base installer step first. Any exception is shown in a message box and not rethrown. Both paths
' are built from the Program Files folder plus one of the two constant suffixes.
Imports System.Web
Imports System.IO
Imports System.Collections
Imports AltaTor.Quotes.Data
<System.ComponentModel.RunInstallerAttribute(True)> Public Class Installer
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Private Const CQUOTES As String = "\altator\quotes\quotes.exe"
    Private Const CFILES As String = "\altator\quotes\files"

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    'Do not modify the following code
    'Use the Component Designer to modify this code
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Protected Overrides Sub OnAfterInstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnAfterInstall(savedState)
        Dim startup As Boolean
        Dim settings As New Settings
        Dim signature As New Data.Signature
        Dim html As String
        Dim plain As String
        Dim sExeFullName As String
        Try
            ' Only the exact value "1" enables an option; a missing parameter or any other value
            ' reads as False.
            startup = (Context.Parameters("Startup") = "1")
            If startup Then
                settings.Save("AutoRun", "true")
            Else
                ' When startup is off, both the startup flag and AutoRun are written; when it is
                ' on, only AutoRun is saved.
                settings.SetQuotesOnStartup(False)
                settings.Save("AutoRun", "false")
            End If
            Dim windowskey As Boolean
            windowskey = (Context.Parameters("Windowskey") = "1")
            ' Only the enabled case is written, so a "0" leaves any value already stored in the
            ' settings unchanged.
            If windowskey Then
                settings.Save("HookWindowsQ", "true")
            End If
            Dim updates As Boolean
            updates = (Context.Parameters("AutoUpdate") = "1")
            If updates Then
                settings.Save("AutoUpdate", "true")
            End If
            Dim showstart As Boolean
            showstart = (Context.Parameters("StartQuotes") = "1")
            If showstart Then
                sExeFullName = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & CQUOTES
                ' Checking first keeps a missing executable from throwing, which would jump to the
                ' catch and skip the signature setup below.
                If System.IO.File.Exists(sExeFullName) Then
                    Shell(sExeFullName)
                Else
                    MsgBox("The installer cannot start Quotes automatically, do it manually through the start menu.")
                End If
            End If

            ' Both variants embed the insert-quote tag. The HTML variant encodes it so its
            ' characters show as text rather than being read as markup.
            html = "<FONT face=tahoma size=2>Change signature<BR><BR>" & HttpUtility.HtmlEncode(Data.Signature.CInsertQuoteTag) & "<BR></FONT>"
            plain = "Change signature" & vbCrLf & vbCrLf & Data.Signature.CInsertQuoteTag
            Dim outlook As Boolean
            outlook = (Context.Parameters("Outlook") = "1")
            If outlook Then
                signature.Add(Data.Signature.eMailerType.OUTLOOK, html, plain, "")
            End If
            Dim outlookexpress As Boolean
            outlookexpress = (Context.Parameters("OutlookExpress") = "1")
            If outlookexpress Then
                signature.Add(Data.Signature.eMailerType.OUTLOOKEXPRESS, html, plain, "")
            End If
        Catch ex As Exception
            MsgBox("Error occured, installation will continue. " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnAfterUninstall(ByVal savedState As System.Collections.IDictionary)
        MyBase.OnAfterUninstall(savedState)
        Dim folder As String
        Dim settings As Settings
        Dim signatures As Signature
        Dim fileName As String
        Try
            ' Uninstall also runs during upgrades, so nothing is removed unless the user answers
            ' Yes.
            If MsgBox("Do you want to delete all Quotes files, signatures and settings? Don't do this if you are upgrading to a newer version of Quotes.", _
            MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                settings = New Settings
                signatures = New Signature
                ' Signatures and settings are cleared before the files, so a later file error
                ' leaves them already removed.
                signatures.RemoveAll()
                settings.Remove()
                folder = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & CFILES
                ' Directory.Delete without recursion needs an empty folder, so the files are
                ' deleted first; a subfolder would still make it throw into the catch.
                For Each fileName In Directory.GetFiles(folder)
                    File.Delete(fileName)
                Next
                Directory.Delete(folder)
            End If
        Catch ex As Exception
            MsgBox("Error occured, uninstall will continue. " & ex.Message)
        End Try
    End Sub


End Class

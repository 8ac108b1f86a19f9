Imports System.Configuration.Install

''' <summary>
''' Does the setup's part for the Installer: its Context is built from the command line as the
''' setup builds it (/Startup=1 /Outlook=1 ...), then Install and Commit run, or Uninstall with /u.
''' </summary>
Public Module Program

    Public Sub Main(ByVal Args() As String)
        Dim Installer As New SetupInstaller
        Dim SavedState As New Hashtable
        Dim Uninstall As Boolean
        Dim Position As Integer

        ' Mono's InstallContext keeps the slash in a name and turns "1" into "true", so the
        ' options are put in as the setup's framework parses them: /Name=value.
        Installer.Context = New InstallContext
        For Each Arg As String In Args
            Position = Arg.IndexOf("=")
            If Arg = "/u" Then
                Uninstall = True
            ElseIf Arg.StartsWith("/") And Position > 1 Then
                Installer.Context.Parameters(Arg.Substring(1, Position - 1)) = Arg.Substring(Position + 1)
            End If
        Next
        If Uninstall Then
            Installer.Uninstall(SavedState)
        Else
            Installer.Install(SavedState)
            Installer.Commit(SavedState)
        End If
    End Sub

    ''' <summary>
    ''' Mono's Installer leaves Install, Commit and Uninstall empty; the framework that the setup
    ''' runs on raises the before and after steps around them, and this does the same.
    ''' </summary>
    Private Class SetupInstaller
        Inherits Installer

        Public Overrides Sub Install(ByVal stateSaver As IDictionary)
            OnBeforeInstall(stateSaver)
            MyBase.Install(stateSaver)
            OnAfterInstall(stateSaver)
        End Sub

        Public Overrides Sub Commit(ByVal savedState As IDictionary)
            OnCommitting(savedState)
            MyBase.Commit(savedState)
            OnCommitted(savedState)
        End Sub

        Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
            OnBeforeUninstall(savedState)
            MyBase.Uninstall(savedState)
            OnAfterUninstall(savedState)
        End Sub
    End Class

End Module

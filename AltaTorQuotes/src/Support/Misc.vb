Imports AltaTor.Quotes.Data
Imports System.Web

Namespace Support
Public Class Misc

    ''' <summary>
    ''' Opens a file, program or URL with whatever the shell has associated with it.
    ''' </summary>
    Private Declare Ansi Function ShellExecute Lib "shell32" Alias "ShellExecuteA" (ByVal hWnd As Integer, _
                                         ByVal lpOperation As String, _
                                         ByVal lpFile As String, _
                                         ByVal lpParameters As String, _
                                         ByVal lpDirectory As String, _
                                         ByVal nShowCmd As Integer) As Integer
    Private Const SW_SHOW = 5

    Public Sub StartProgram(ByRef PathName As String, ByVal ErrorString1 As String, ByVal ErrorString2 As String)

        Dim retVal As Integer
        Dim Settings As Settings = New Settings
        ' Empty strings, not Nothing: Mono's marshalling of a Declare's String fails on Nothing.
        retVal = ShellExecute(0, "open", PathName, "", "", SW_SHOW)
        ' Return values below 32 are treated as failure and reported in an information box that
        ' names PathName.
        If retVal < 32 Then
            MsgBox(ErrorString1 & vbNewLine & ErrorString2 & PathName, MsgBoxStyle.Information)
        End If

    End Sub

    ''' <summary>
    ''' Opens the default mail client with a prefilled message through a mailto: URL.
    ''' </summary>
    Public Sub SendEmail(ByVal [To] As String, Optional ByVal Subject As String = "", Optional ByVal Message As String = "")

        Dim aProcess As ProcessStartInfo
        Try
            aProcess = New ProcessStartInfo
            aProcess.UseShellExecute = True
            ' Recipient, subject and message are percent-encoded, spaces as "%20" and line breaks
            ' as "%0D%0A", which is how mailto: reads them.
            aProcess.FileName = "mailto:" & Uri.EscapeDataString([To]) & _
                                "?subject=" & Uri.EscapeDataString(Subject) & _
                                "&body=" & Uri.EscapeDataString(Message)
            Process.Start(aProcess)
        Catch ex As Exception
            ' The original exception is kept as the inner exception.
            Throw New Exception("Default mail client could not be started.", ex)
        End Try

    End Sub

End Class
End Namespace

Imports System.IO
Imports AltaTor.Quotes.Support
Imports Xunit

''' <summary>
''' Starting a program, composing a mail and the messenger status.
''' </summary>
Public Class MiscTests
    Inherits RegistryTest

    <Fact>
    Public Sub StartProgramStartsAnExecutable()
        Dim Mark As String = Made(Path.GetTempFileName())
        Dim Program As String = Made(Path.GetTempFileName())
        ' Mark is deleted so that only the started script can make it exist again.
        File.Delete(Mark)
        File.WriteAllText(Program, "#!/bin/sh" & vbLf & "touch '" & Mark & "'" & vbLf)
        ' chmod marks the script as executable so StartProgram can run it directly.
        Process.Start("chmod", "+x " & Program).WaitForExit()
        Call New Misc().StartProgram(Program, "Cannot start", "Path: ")
        ' The program runs asynchronously, so the test polls up to 50 times at 100 ms, about five
        ' seconds in all.
        For Wait As Integer = 1 To 50
            If File.Exists(Mark) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(Mark))
    End Sub

    <Fact>
    Public Sub StartProgramShowsABoxForAMissingPath()
        Answer("Return")
        Call New Misc().StartProgram("/no/such/program", "Cannot start", "Path: ")
        Assert.True(Answered())
    End Sub

    <Fact>
    Public Sub SendEmailRaisesItsOwnErrorWhenNoMailClientStarts()
        Dim Raised As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New Misc().SendEmail("someone@example.com", "Hello", "A quote"))
        ' The message comes from SendEmail itself, and the original failure is kept as
        ' InnerException.
        Assert.Equal("Default mail client could not be started.", Raised.Message)
        Assert.NotNull(Raised.InnerException)
    End Sub

    <Fact>
    Public Sub MessengerQuoteAndClearQuoteRaiseNothingWithoutAMessenger()
        ' There is no assert, so the test passes as long as neither call throws.
        Dim Messenger As New Messenger
        Messenger.Quote("Anon", "Be kind")
        Messenger.ClearQuote()
    End Sub
End Class

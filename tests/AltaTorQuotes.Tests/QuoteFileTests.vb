Imports System.IO
Imports Xunit

''' <summary>
''' Adding and deleting quotes in a quote file, which needs no settings.
''' </summary>
Public Class QuoteFileTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new file name in the temp folder, so tests never share a
    ''' file, and Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly mFile As String = Path.Combine(Path.GetTempPath(), "quotes-" & Guid.NewGuid.ToString & ".txt")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(mFile) Then File.Delete(mFile)
    End Sub

    <Fact>
    Public Sub AddToDataFileAppendsAQuoteOnItsOwnLine()
        ' The text has no line break at its end, yet the expected result still shows the new quote
        ' on a line of its own.
        File.WriteAllText(mFile, "First - One")
        Assert.True(New Data.Quotes().AddToDataFile(mFile, "Second - Two"))
        Assert.Equal(New String() {"First - One", "Second - Two"}, File.ReadAllLines(mFile))
    End Sub

    <Fact>
    Public Sub AddToDataFileOnAMissingFileWritesNothing()
        ' No file is written first, so AddToDataFile is expected to return False and not create
        ' the file.
        Assert.False(New Data.Quotes().AddToDataFile(mFile, "Lost - Nobody"))
        Assert.False(File.Exists(mFile))
    End Sub

    <Fact>
    Public Sub DeleteFromDataFileDropsTheLineAtItsPosition()
        File.WriteAllText(mFile, "One" & vbCrLf & "Two" & vbCrLf & "Three" & vbCrLf)
        ' Position 2 counts from 1, so of One, Two and Three it removes Two.
        Call New Data.Quotes().DeleteFromDataFile(mFile, 2)
        Assert.Equal(New String() {"One", "Three"}, File.ReadAllLines(mFile))
    End Sub
End Class

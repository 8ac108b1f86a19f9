Imports System.IO
Imports AltaTor.Quotes.Support
Imports Xunit

''' <summary>
''' Reading quotes by the Order setting, picking a registered quote file,
''' listing the quote files and keeping the numbered QuoteFile settings.
''' </summary>
Public Class QuoteTests
    Inherits RegistryTest

    Private Const CSorry As String = "Sorry no quote today. Visit AltaTor.com."
    Private ReadOnly mQuotes As New Data.Quotes
    Private ReadOnly mSettings As New Settings
    ''' <summary>
    ''' extra.txt sits in the program's files folder, so it counts as a quote file there alongside
    ''' wisdom.txt; Made has it deleted after each test.
    ''' </summary>
    Private ReadOnly mFile As String = Made(ProgramFolder("files/extra.txt"))

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from these three lines
        ' and from the registry keys that the base class dropped.
        File.WriteAllLines(mFile, New String() {"One", "Two", "Three"})
    End Sub

    <Fact>
    Public Sub ReadDrawsALineOfTheNamedFile()
        Assert.Contains(mQuotes.Read(mFile), File.ReadAllLines(mFile))
    End Sub

    <Fact>
    Public Sub ReadInSequentialOrderAdvancesAndWraps()
        mSettings.Save("Order", "sequential")
        ' With Position unset, four reads give One, Two and Three and then wrap back to One.
        Assert.Equal(New String() {"One", "Two", "Three", "One"}, _
                     New String() {mQuotes.Read(mFile), mQuotes.Read(mFile), mQuotes.Read(mFile), mQuotes.Read(mFile)})
        ' The stored Position ends at 2, the line after the last one returned.
        Assert.Equal("2", mSettings.Read("Position"))
    End Sub

    <Fact>
    Public Sub ReadInStaticOrderKeepsThePosition()
        mSettings.Save("Order", "static")
        mSettings.Save("Position", "2")
        ' In static order, Read keeps returning the line at Position (2 gives Two) and leaves
        ' Position unchanged.
        Assert.Equal("Two", mQuotes.Read(mFile))
        Assert.Equal("Two", mQuotes.Read(mFile))
        Assert.Equal("2", mSettings.Read("Position"))
    End Sub

    <Fact>
    Public Sub ReadGivesTheFallbackForABlankLineOrAMissingFile()
        File.WriteAllLines(mFile, New String() {"One", " ", "Three"})
        mSettings.Save("Order", "static")
        mSettings.Save("Position", "2")
        Assert.Equal(CSorry, mQuotes.Read(mFile))
        Assert.Equal(CSorry, mQuotes.Read(ProgramFolder("files/missing.txt")))
    End Sub

    <Fact>
    Public Sub ReadWithoutAFileDrawsFromTheRegisteredOnes()
        Dim DataFile As String = "ignored"
        Dim Position As Integer
        ' With no files registered, the ByRef overload replaces DataFile with the file it read and
        ' sets Position to the 1-based number of the line returned, hence Position - 1 below.
        Dim Quote As String = mQuotes.Read(DataFile, Position)
        ' Plain concatenation works only because the shared constructor of RegistryTest makes
        ' BaseDirectory end in a separator.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory & "files\wisdom.txt", DataFile)
        Assert.Equal(File.ReadAllLines(ProgramFolder("files/wisdom.txt"))(Position - 1), Quote)
    End Sub

    <Fact>
    Public Sub ReadWithRandomSelectDrawsFromTheFilesFolder()
        ' RandomSelect lets Read pick any file in the files folder (here extra.txt or wisdom.txt)
        ' and report its choice in DataFile.
        mSettings.Save("RandomSelect", "true")
        Dim DataFile As String = ""
        Dim Position As Integer
        Dim Quote As String = mQuotes.Read(DataFile, Position)
        Assert.Contains(DataFile, New String() {ProgramFolder("files\extra.txt"), ProgramFolder("files\wisdom.txt")})
        Assert.Equal(File.ReadAllLines(DataFile)(Position - 1), Quote)
    End Sub

    <Fact>
    Public Sub ReadDropsRegisteredFilesThatAreGoneOrOutsideTheFilesFolder()
        ' The first entry names a missing file, the second a temp file outside the files folder,
        ' and the third the only file that should be kept.
        mSettings.Save("QuoteFile1", ProgramFolder("files/gone.txt"))
        mSettings.Save("QuoteFile2", Path.GetTempFileName())
        mSettings.Save("QuoteFile3", mFile)
        ' An empty path with position 0 makes Read draw from the registered files, and the list is
        ' checked on that read.
        mQuotes.Read("", 0)
        ' The kept file is renumbered down to QuoteFile1 and QuoteFile2 is cleared, so the
        ' numbered entries stay without gaps.
        Assert.Equal(mFile, mSettings.Read("QuoteFile1"))
        Assert.Equal("", mSettings.Read("QuoteFile2"))
    End Sub

    <Fact>
    Public Sub ReadMovesTheFirstKeptFileUpWhenTheUnnumberedOneIsGone()
        mSettings.Save("QuoteFile", ProgramFolder("files/gone.txt"))
        mSettings.Save("QuoteFile1", mFile)
        mQuotes.Read("", 0)
        ' When the unnumbered QuoteFile is gone, the first kept numbered entry takes its place.
        Assert.Equal(mFile, mSettings.Read("QuoteFile"))
    End Sub

    <Fact>
    Public Sub FileNamesListsTheFilesFolderAndFileCountTheRegisteredFiles()
        Dim Names As List(Of String) = mQuotes.FileNames.Cast(Of String).ToList
        ' The names are sorted because the order in which a folder lists its files is not fixed.
        Names.Sort()
        Assert.Equal(New String() {"extra.txt", "wisdom.txt"}, Names)
        mSettings.Save("QuoteFile1", mFile)
        mSettings.Save("QuoteFile2", ProgramFolder("files/wisdom.txt"))
        ' Only the two numbered entries saved here are counted, since QuoteFile itself is unset.
        Assert.Equal(2, mQuotes.FileCount)
    End Sub

    <Fact>
    Public Sub RebuildRegistryAddsAndRemovesAFile()
        mSettings.Save("QuoteFile", "first.txt")
        ' False adds mFile after the existing entry as QuoteFile1; True removes it again and
        ' leaves QuoteFile1 empty.
        mQuotes.RebuildRegistry("QuoteFile", mFile, False)
        Assert.Equal(New String() {"first.txt", mFile}, New String() {mSettings.Read("QuoteFile"), mSettings.Read("QuoteFile1")})
        mQuotes.RebuildRegistry("QuoteFile", mFile, True)
        Assert.Equal(New String() {"first.txt", ""}, New String() {mSettings.Read("QuoteFile"), mSettings.Read("QuoteFile1")})
    End Sub

    <Fact>
    Public Sub RebuildRegistryAddsAFileAlreadyListedWithoutAGap()
        mSettings.Save("QuoteFile", "first.txt")
        mSettings.Save("QuoteFile1", mFile)
        ' The file is already at QuoteFile1, so adding it again keeps one copy and leaves
        ' QuoteFile2 empty.
        mQuotes.RebuildRegistry("QuoteFile", mFile, False)
        Assert.Equal(New String() {"first.txt", mFile, ""}, New String() {mSettings.Read("QuoteFile"), mSettings.Read("QuoteFile1"), mSettings.Read("QuoteFile2")})
    End Sub

    <Fact>
    Public Sub RebuildRegistryMovesTheFirstNumberedFileUpWhenTheUnnumberedOneGoes()
        mSettings.Save("QuoteFile", "first.txt")
        mSettings.Save("QuoteFile1", "second.txt")
        ' Removing the unnumbered entry moves QuoteFile1 up into it and clears QuoteFile1.
        mQuotes.RebuildRegistry("QuoteFile", "first.txt", True)
        Assert.Equal(New String() {"second.txt", ""}, New String() {mSettings.Read("QuoteFile"), mSettings.Read("QuoteFile1")})
    End Sub
End Class

Imports AltaTor.Quotes.Support
Imports Xunit

''' <summary>
''' The settings under Software\Quotes and the Run value.
''' </summary>
Public Class SettingsTests
    Inherits RegistryTest

    ''' <summary>
    ''' SetQuotesOnStartup is expected to add to this key a value that is named by the program's
    ''' path and holds that path.
    ''' </summary>
    Private Const CRun As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private ReadOnly mSettings As New Settings

    <Fact>
    Public Sub ReadSavesItsDefaultAndSaveAndDeleteChangeAValue()
        ' Reading an unset Order returns random and also writes that default under
        ' Software\Quotes, as Stored shows.
        Assert.Equal("random", mSettings.Read("Order"))
        Assert.Equal("random", Stored("Software\Quotes", "Order"))
        mSettings.Save("Interval", "5")
        Assert.Equal("5", mSettings.Read("Interval"))
        mSettings.Delete("Interval")
        ' After Delete, Interval reads as its default of 0.
        Assert.Equal("0", mSettings.Read("Interval"))
        ' QuotesPath is the base directory, including the closing separator.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, mSettings.QuotesPath)
    End Sub

    <Fact>
    Public Sub SaveOfAnEmptyValueDeletesIt()
        mSettings.Save("Order", "static")
        ' Saving an empty string deletes the value instead of storing it, so the next Read returns
        ' the default random.
        mSettings.Save("Order", "")
        Assert.Null(Stored("Software\Quotes", "Order"))
        Assert.Equal("random", mSettings.Read("Order"))
    End Sub

    <Fact>
    Public Sub SubKeysAreSavedListedAndDeletedAndRemoveTakesTheTree()
        ' A backslash in the key makes a subkey under Software\Quotes, and the second argument is
        ' the value name.
        mSettings.Save("Signatures\first", "HTM", "<B>")
        mSettings.Save("Signatures\second", "HTM", "<I>")
        Assert.Equal("<B>", mSettings.Read("Signatures\first", "HTM"))
        ' A value missing from an existing subkey reads as an empty string.
        Assert.Equal("", mSettings.Read("Signatures\first", "TXT"))
        Assert.Equal(2, mSettings.Count("Signatures"))
        ' Name takes a 1-based position given as a string, so 2 gives second.
        Assert.Equal("second", mSettings.Name("Signatures", "2"))
        mSettings.Delete("Signatures", 1)
        Assert.False(mSettings.Exists("Signatures\first"))
        Assert.True(mSettings.Exists("Signatures\second"))
        ' Remove takes the whole Software\Quotes tree, so Exists of the empty subkey name is False
        ' and Count is 0.
        mSettings.Remove()
        Assert.False(mSettings.Exists(""))
        Assert.Equal(0, mSettings.Count("Signatures"))
    End Sub

    <Fact>
    Public Sub SetQuotesOnStartupAddsAndRemovesTheRunValue()
        Dim Program As String = AppDomain.CurrentDomain.BaseDirectory & "quotes.exe"
        ' The Run key is created first so that SetQuotesOnStartup has a key to write into.
        Seed(CRun, Nothing, Nothing)
        Assert.True(mSettings.SetQuotesOnStartup(True))
        Assert.Equal(Program, Stored(CRun, Program))
        mSettings.SetQuotesOnStartup(False)
        Assert.Null(Stored(CRun, Program))
    End Sub
End Class

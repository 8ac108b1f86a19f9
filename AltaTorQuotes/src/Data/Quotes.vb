' Reads, appends and deletes quotes in plain-text files that hold one quote per line, and keeps a
' list of quote file paths in settings under QuoteFile, QuoteFile1, QuoteFile2 and so on. Reading
' compacts that list, picks a file, counts its lines, picks a line from the Order setting and
' returns it, or a fallback message. The VB file calls all use file number 1, so each method must
' close it before another method opens it.
Option Explicit On 
Namespace Data
    Public Class Quotes
        ''' <summary>
        ''' Passes position 0, so a quote comes back only when Order is random, sequential or
        ''' static; any other Order matches no line and gives the fallback message.
        ''' </summary>
        Public Function Read(ByVal DataFile As String) As String
            Return Me.ReadHelper(DataFile, 0)
        End Function
        'Reads a line of data from DataFile based on QuotePosition
        Public Function Read(ByRef DataFile As String, ByRef QuotePosition As Integer) As String
            ' Clearing the path makes ReadHelper choose the file itself, and the chosen path and
            ' position come back to the caller through both ByRef arguments.
            DataFile = ""
            Return ReadHelper(DataFile, QuotePosition)
        End Function
        Private Function ReadHelper(ByRef DataFile As String, ByRef QuotePosition As Integer) As String
            Dim settings As New AltaTor.Quotes.Support.Settings()
            Dim quoteFileNames As Collection
            Dim thisLine As Integer
            Dim eofCount As Integer
            Dim quoteLine As String
            On Error GoTo NoQuoteError
            ' Runs first so the QuoteFile keys are already compacted when RandomSelectFile or the
            ' unnumbered QuoteFile key is read below.
            CheckQuoteFiles()

            If DataFile Is Nothing Or DataFile = "" Then
                If LCase(settings.Read("RandomSelect")) = "false" Then
                    DataFile = RandomSelectFile()
                Else
                    quoteFileNames = Me.FileNames
                    If quoteFileNames.Count > 0 Then
                        Randomize()
                        ' Collection indexes start at 1, and Int(count * Rnd()) gives 0 to count -
                        ' 1. With 3 names and Rnd 0.7, Int(2.1) + 1 picks the third name.
                        DataFile = AppDomain.CurrentDomain.BaseDirectory & "files\" & quoteFileNames(Int(quoteFileNames.Count * Rnd()) + 1)
                    Else
                        DataFile = settings.Read("QuoteFile")
                    End If
                End If
            End If
            ' CalcEOF opens and closes file number 1 itself, so it must finish before the FileOpen
            ' below. A missing file counts as 0 lines, and FileOpen then jumps to NoQuoteError.
            eofCount = CalcEOF(DataFile)

            FileOpen(1, DataFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

            'Make sure position passed by refence is within range and cast as string
            Select Case LCase(settings.Read("Order"))
                Case "random"
                    Randomize()
                    QuotePosition = Int(eofCount * Rnd()) + 1
                Case "sequential"
                    QuotePosition = settings.Read("Position")
                    If eofCount < QuotePosition Or QuotePosition <= 0 Then
                        QuotePosition = 1
                    End If
                    settings.Save("Position", QuotePosition + 1)
                Case "static"
                    ' Static reads the same stored position but never advances it.
                    QuotePosition = settings.Read("Position")
                    If eofCount < QuotePosition Or QuotePosition <= 0 Then
                        QuotePosition = 1
                    End If
            End Select
            thisLine = 1
            ' Every line is read, even after the match. When QuotePosition is outside 1 to
            ' eofCount, ReadHelper stays Nothing and the blank check below returns the fallback.
            While Not EOF(1)
                quoteLine = LineInput(1)
                If thisLine = QuotePosition Then
                    ReadHelper = quoteLine
                End If
                thisLine = thisLine + 1
            End While
            FileClose(1)

            If Trim(ReadHelper) = "" Then
                Return "Sorry no quote today. Visit AltaTor.com."
            Else
                Return ReadHelper
            End If

' Reached only through On Error, because both Return statements above exit before this label.
NoQuoteError:
            FileClose(1)
            Return "Sorry no quote today. Visit AltaTor.com."

        End Function
        Private Function RandomSelectFile() As String
            Dim settings As New Support.Settings
            Dim selectedQuoteFile As Integer
            Dim quoteFileCount As Integer

            quoteFileCount = FileCount()
            If quoteFileCount >= 1 Then
                Randomize()
                ' Gives 0 to count, where 0 selects the unnumbered key. With 2 numbered keys and
                ' Rnd 0.5, Int(1.5) = 1 reads QuoteFile1.
                selectedQuoteFile = Int((quoteFileCount + 1) * Rnd())
                If selectedQuoteFile = 0 Then
                    RandomSelectFile = settings.Read("QuoteFile")
                Else
                    RandomSelectFile = settings.Read("QuoteFile" & selectedQuoteFile)
                End If
            Else
                RandomSelectFile = settings.Read("QuoteFile")
            End If
        End Function
        ''' <summary>
        ''' Returns True only when the file exists and was rewritten. A missing file is not created,
        ''' and the result stays False.
        ''' </summary>
        Public Overloads Function AddToDataFile(ByRef DataFile As String, ByRef Data As String) As Boolean
            If System.IO.File.Exists(DataFile) Then
                Dim fileData As String
                Dim dataReader As New System.IO.StreamReader(DataFile)
                fileData = dataReader.ReadToEnd
                dataReader.Close()
                ' Without this line break the new quote would join the last line. An empty file
                ' gets none, so the quote becomes line 1.
                If fileData <> "" And Not fileData.EndsWith(vbCrLf) Then
                    fileData &= vbCrLf
                End If
                ' A StreamWriter given only a path overwrites the file, so the old content is
                ' written back with Data after it, ended by WriteLine's line break.
                Dim dataWriter As New System.IO.StreamWriter(DataFile)
                dataWriter.WriteLine(fileData & Data)
                dataWriter.Close()
                AddToDataFile = True
            End If
        End Function
        Public Overloads Function DeleteFromDataFile(ByRef DataFile As String, ByRef QuotePosition As Integer) As Boolean
            Dim lineOffSet As Integer
            Dim thisLine As Integer
            Dim eofCount As Integer
            Dim quoteLine As String
            Dim tempQuotes() As String
            eofCount = CalcEOF(DataFile)
            FileOpen(1, DataFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)
            ' The eofCount + 1 slots hold every line even when no line is dropped.
            ReDim tempQuotes(eofCount)
            While Not EOF(1)
                If thisLine = QuotePosition - 1 Then
                    quoteLine = LineInput(1)
                    lineOffSet = 1
                Else
                    tempQuotes(thisLine - lineOffSet) = LineInput(1)
                End If
                thisLine = thisLine + 1
            End While
            FileClose(1)

            ' The file is recreated with eofCount - lineOffSet lines. An out-of-range position
            ' leaves lineOffSet at 0, so every line is written back.
            Kill(DataFile)
            Dim iterator As Integer

            FileOpen(1, DataFile, OpenMode.Output, OpenAccess.Write, OpenShare.LockReadWrite)
            While iterator < eofCount - lineOffSet
                PrintLine(1, tempQuotes(iterator))
                iterator = iterator + 1
            End While
            FileClose(1)
            ' True when a line was found at QuotePosition and dropped.
            DeleteFromDataFile = (lineOffSet = 1)
        End Function
        Public Function FileNames() As Collection
            Dim quoteFiles As New Collection
            Dim file As String
            ' Only bare names are collected, and ReadHelper rebuilds the full path from the same
            ' folder. A missing folder gives an empty collection.
            If IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "files") Then
                For Each file In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "files", "*.txt")
                    quoteFiles.Add(FileNameExPath(file))
                Next
            End If

            Return quoteFiles
        End Function
        Private Function FileNameExPath(ByVal fileName As String) As String
            On Error Resume Next
            ' InStrRev is 1-based, so removing that many characters drops everything up to and
            ' including the last "\" or "/". For example, "C:\a\b.txt" has its last "\" at position
            ' 5 and becomes "b.txt".
            Return fileName.Remove(0, InStrRev(fileName.Replace("/", "\"), "\"))
        End Function
        Private Function CalcEOF(ByRef DataFile As String) As Integer
            On Error GoTo LogExit

            Dim eofCount As Integer
            Dim quoteLine As String

            ' On any error the handler closes file number 1 and returns the lines counted so far,
            ' which is 0 when the file cannot be opened.
            FileOpen(1, DataFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)
            While Not EOF(1)
                quoteLine = LineInput(1)
                eofCount = eofCount + 1
            End While
            FileClose(1)
            Return eofCount

LogExit:
            FileClose(1)
            Return eofCount
        End Function
        Private Sub CheckQuoteFiles()
            Dim i As Integer
            Dim quoteNum As Integer
            Dim oldQuoteFiles() As String
            Dim settings As New AltaTor.Quotes.Support.Settings()
            ' Each key is read and then deleted, from QuoteFile through the first empty numbered
            ' key, which is deleted too. That empty last slot is trimmed off after the loop.
            ReDim oldQuoteFiles(i)
            oldQuoteFiles(i) = settings.Read("QuoteFile")
            settings.Delete("QuoteFile")
            i = 1
            ReDim Preserve oldQuoteFiles(i)
            oldQuoteFiles(i) = settings.Read("QuoteFile" & i)
            settings.Delete("QuoteFile" & i)
            While oldQuoteFiles(i) <> ""
                i = i + 1
                ReDim Preserve oldQuoteFiles(i)
                oldQuoteFiles(i) = settings.Read("QuoteFile" & i)
                settings.Delete("QuoteFile" & i)
            End While
            ReDim Preserve oldQuoteFiles(i - 1)
            ' The bound i - 1 is evaluated once, before i is reset to 0, so the loop visits every
            ' collected entry.
            For i = 0 To i - 1
                ' Only paths inside the files folder that Dir still finds are saved again, since
                ' every key was deleted above. For example, an empty QuoteFile with QuoteFile1 = a
                ' and QuoteFile2 = b becomes QuoteFile = a and QuoteFile1 = b.
                If InStr(1, oldQuoteFiles(i), AppDomain.CurrentDomain.BaseDirectory & "files") = 0 Then
                    'DO NOT RELOCATE
                ElseIf i = 0 Then
                    If Dir(oldQuoteFiles(i)) <> "" Then
                        settings.Save("QuoteFile", oldQuoteFiles(i))
                        quoteNum = quoteNum + 1
                    End If
                Else
                    If Dir(oldQuoteFiles(i)) <> "" Then
                        ' While no file is kept yet, the first one moves up to the unnumbered key.
                        settings.Save("QuoteFile" & IIf(quoteNum = 0, "", quoteNum), oldQuoteFiles(i))
                        quoteNum = quoteNum + 1
                    End If
                End If
            Next i
        End Sub

        Public Function FileCount() As Integer
            Dim quoteFile As String
            Dim settings As New AltaTor.Quotes.Support.Settings
            Dim quoteFileCount As Integer

            quoteFile = settings.Read("QuoteFile")
            If quoteFile <> "" Then
                quoteFileCount = 0
            End If

            ' The seed value makes the loop run at least once. The unnumbered QuoteFile key is
            ' never counted.
            quoteFile = " "
            While quoteFile <> ""
                ' The & operator binds more loosely than +, so the first pass reads QuoteFile1.
                ' Counting stops at the first empty numbered key.
                quoteFile = settings.Read("QuoteFile" & quoteFileCount + 1)
                If quoteFile <> "" Then
                    quoteFileCount = quoteFileCount + 1
                End If
            End While

            FileCount = quoteFileCount
        End Function
        ''' <summary>
        ''' CompareFile is taken out and, unless Remove is True, added back at the end, so a file
        ''' already listed moves to the end instead of appearing twice.
        ''' </summary>
        Public Sub RebuildRegistry(ByRef RegistryKey As String, ByRef CompareFile As String, ByRef Remove As Boolean)
            Dim settings As New AltaTor.Quotes.Support.Settings()
            Dim i As Integer
            Dim quoteNum As Integer
            Dim existingFiles() As String
            Dim totalFiles As Integer
            ReDim existingFiles(i)
            If settings.Read(RegistryKey) <> CompareFile Then
                ReDim Preserve existingFiles(i)
                existingFiles(i) = settings.Read(RegistryKey)
            End If
            ' FileCount counts QuoteFile keys, whatever RegistryKey is.
            totalFiles = Me.FileCount
            quoteNum = 1
            For i = 1 To totalFiles
                If settings.Read(RegistryKey & i) <> CompareFile And settings.Read(RegistryKey & i) <> "" Then
                    ReDim Preserve existingFiles(quoteNum)
                    existingFiles(quoteNum) = settings.Read(RegistryKey & i)
                    quoteNum = quoteNum + 1
                End If
            Next
            ' quoteNum is now the slot after the last kept file, so the new file leaves no gap.
            If Remove = False Then
                ReDim Preserve existingFiles(quoteNum)
                existingFiles(quoteNum) = CompareFile
            End If
            If settings.Read(RegistryKey) = CompareFile Then
                settings.Delete(RegistryKey)
            End If
            For i = 1 To Me.FileCount
                settings.Delete(RegistryKey & i)
            Next
            quoteNum = 1
            For i = 0 To UBound(existingFiles)
                ' Slot 0 stays empty when the unnumbered value matched CompareFile, and then slot
                ' 1 is promoted by advancing i. For example, removing a from QuoteFile = a,
                ' QuoteFile1 = b and QuoteFile2 = c gives QuoteFile = b and QuoteFile1 = c.
                If i = 0 Then
                    If existingFiles(i) <> "" Then
                        settings.Save(RegistryKey, existingFiles(i))
                    Else
                        i = i + 1
                        If i <= UBound(existingFiles) Then
                            settings.Save(RegistryKey, existingFiles(i))
                        End If
                    End If
                Else
                    settings.Save(RegistryKey & quoteNum, existingFiles(i))
                    quoteNum = quoteNum + 1
                End If
            Next
        End Sub

    End Class

End Namespace

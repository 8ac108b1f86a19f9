' Stores the program's settings as values under the current user's Software\Quotes registry key,
' and points several mail clients at a signature file. Flat values go through ANSI Win32 registry
' calls on the handle mQuotesHandle, which the constructor opens or creates. Subkey values and
' lists use the .NET RegistryKey API under the same path. Read falls back to SetStandardValue for
' a missing value, and that function writes the default back so the next read finds it. The
' registry signature setters repoint mQuotesHandle at other keys so that Read and Save act there,
' then reopen Software\Quotes. Any new code that does the same must also end by restoring the
' handle.
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

Namespace Support
    ''' <summary>
    ''' One instance holds one open handle, and every flat Read, Save and Delete on an instance
    ''' targets whatever key that handle refers to at the moment.
    ''' </summary>
    Public Class Settings
        'Beschikbare registry settings
        '******************************
        'crlf
        'interval
        'hookwindowsq
        'scrtiming
        'quotefile
        'path
        'scrinterval
        'order
        'randomselect
        'fortunebuffer
        'backupfile
        'addclipboard
        'autorun
        'createsignature
        'lastsignature
        'quickshow
        'scrtransition
        'firstrun
        'showdatafilesagain
        'language
        'password
        '******************************
        'Registry keys
        Private Enum HKEYS
            HKEY_CURRENT_USER = -2147483647
            HKEY_LOCAL_MACHINE = -2147483646
        End Enum
        'Registry action constants
        Private Const REG_DWORD = 4
        Private Const REG_SZ = 1
        Private Const REG_EXPAND_SZ = 2
        Private Const ERROR_NO_MORE_ITEMS = 259
        Private Const ERROR_SUCCESS = 0
        'Registry handle
        Private mQuotesHandle As Integer
        'Foutmelding
        Private Const CErrorOutlook As String = "Error creating Outlook signature."
        Private CSignaturesPath As String = "Signatures"
        ''' <summary>
        ''' Appended directly to the roaming application data folder, so it keeps its leading and
        ''' trailing backslash; DefaultSignaturePath relies on both.
        ''' </summary>
        Private CAppDataSignaturesPath As String = "\Quotes\Signatures\"
        Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer 'verkrijgt de windowsdirectory
        Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer 'haalt de systemdirectory op
        Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
        Private Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
        Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
        Private Declare Function RegSetValueEx2 Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As Integer, ByVal cbData As Integer) As Integer
        Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
        Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
        Private Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer
        Private Declare Function RegEnumKey Lib "advapi32.dll" Alias "RegEnumKeyA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByVal cbName As Integer) As Integer

        <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
            ' Opens the settings key, creating it on first run, so every later flat call has a
            ' handle to work on.
            OpenRegKey(HKEYS.HKEY_CURRENT_USER, "software\Quotes", mQuotesHandle)
        End Sub
        'This function opens a certain subkey in the registry
        <System.Diagnostics.DebuggerStepThrough()> Private Function OpenRegKey(ByRef hKey As HKEYS, ByRef SectionPath As String, ByRef lHandle As Integer)
            ' The handle is written through lHandle, and when opening fails the key is created
            ' instead. The result of neither call is returned, so callers always get True.
            Dim lResult As Integer = RegOpenKey(hKey, SectionPath, lHandle)
            If lResult <> ERROR_SUCCESS Then lResult = RegCreateKey(hKey, SectionPath, lHandle)
            Return True
        End Function
        'This function opens a certain subkey in the registry, but does not create a key if it doesn't exist
        Private Function OpenRegKeyWithoutCreate(ByRef hKey As HKEYS, ByRef SectionPath As String, ByRef lHandle As Integer)
            ' Returns True only when the open succeeds; otherwise nothing is created and the
            ' function ends without setting a return value.
            Dim lResult As Integer = RegOpenKey(hKey, SectionPath, lHandle)
            If lResult = ERROR_SUCCESS Then Return True
        End Function
        'This function reads the registry key name
        Public Function Read(ByVal Name As String) As String
            Dim lValLen As Integer
            Dim Value As String
            Dim BufferValue As String
            Dim result As Integer
            ' lValLen goes in as the buffer size and comes back as the number of bytes stored,
            ' which for a string value includes its terminating null.
            lValLen = 10000
            BufferValue = New String(Chr(0), lValLen)
            'Read the registry key
            result = RegQueryValueEx(mQuotesHandle, Name, 0, REG_SZ, BufferValue, lValLen)
            If result = ERROR_SUCCESS Then
                ' On success the trailing null is cut off: a stored value random comes back with
                ' length 7, and Left keeps 6 characters. A zero length takes the first branch and
                ' yields an empty string.
                If lValLen <= 0 Then
                    Value = Left(BufferValue, lValLen)
                Else
                    Value = Left(BufferValue, lValLen - 1)
                End If
            Else
                ' Unable to read the key or it is not set
                Value = SetStandardValue(Name)
            End If
            ' SetStandardValue returns Nothing for names that have no default, so this turns every
            ' missing value without a default into an empty string.
            If Value Is Nothing Then Value = ""
            Return Value
        End Function
        'This function reads the registry key subkey Name
        Public Function Read(ByVal SubKey As String, ByVal Name As String) As String
            ' Opens the key read-only below Software\Quotes. A missing subkey and a missing value
            ' both give an empty string, and any stored type is converted with CStr.
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey)
            If QuotesKey Is Nothing = False Then
                If QuotesKey.GetValue(Name) Is Nothing = False Then
                    Read = CStr(QuotesKey.GetValue(Name))
                Else
                    Read = ""
                End If
            Else
                Read = ""
            End If
        End Function
        'This function reads the name of key number "Index"
        Public Function Name(ByVal SubKey As String, ByVal Index As String) As String
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey)
            If QuotesKey Is Nothing = False Then
                ' Index is one-based and is converted from String, while GetSubKeyNames is indexed
                ' from zero, so Index 1 returns the first name. An index past the end throws
                ' instead of returning an empty string.
                Name = QuotesKey.GetSubKeyNames(Index - 1)
            Else
                Name = ""
            End If
        End Function
        Public Function Exists(ByVal SubKey As String) As Boolean
            ' Tests only whether the subkey below Software\Quotes can be opened for reading.
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey)
            If QuotesKey Is Nothing Then
                Exists = False
            Else
                Exists = True
            End If
        End Function
        Public Function Count(ByVal SubKey As String) As Integer
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey)
            If QuotesKey Is Nothing = False Then
                ' Counts the direct child keys of the subkey, not its values. A missing subkey
                ' counts as zero, which fits the one-based Index used by Name and Delete.
                Count = QuotesKey.SubKeyCount
            Else
                Count = 0
            End If
        End Function
        'This function saves a certain value in the quotes key
        Public Sub Save(ByVal Name As String, ByVal Value As String)
            Dim Result As Integer
            ' An empty value removes the registry value instead of storing it, so a later Read
            ' falls back to the default again.
            If Len(Value) = 0 Then
                Delete(Name)
                Exit Sub
            End If
            ' Writes a string value through the shared handle, so it lands in whichever key
            ' mQuotesHandle points at; the signature setters rely on this.
            Result = RegSetValueEx(mQuotesHandle, Name, 0, REG_SZ, Value, Len(Value))
        End Sub
        'This function saves a certain value in a subkey section
        Public Sub Save(ByVal SubKey As String, ByVal Name As String, ByVal Value As String)
            ' Opens the subkey writable first and creates it, with any missing parents, only when
            ' it is absent.
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey, True)
            If QuotesKey Is Nothing Then
                QuotesKey = Registry.CurrentUser.CreateSubKey("Software\Quotes\" & SubKey)
            End If
            QuotesKey.SetValue(Name, Value)
        End Sub
        Public Sub Remove()
            Dim SoftwareKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software", True)
            ' Deletes the whole settings tree together with every subkey below it.
            SoftwareKey.DeleteSubKeyTree("Quotes")
        End Sub
        Public Sub Delete(ByRef Name As String)
            Dim Result As Integer
            ' Removes one value from the key mQuotesHandle points at; a value that does not exist
            ' leaves the key unchanged.
            Result = RegDeleteValue(mQuotesHandle, Name)
        End Sub
        'Delete a subkey of the quotes key from registry
        Public Sub Delete(ByVal SubKey As String, ByVal Index As Integer)
            Dim QuotesKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Quotes\" & SubKey, True)
            If QuotesKey Is Nothing = False Then
                ' Index is one-based like in Name, so Delete(SubKey, 1) removes the first child
                ' listed by GetSubKeyNames. DeleteSubKey removes only a child that has no subkeys
                ' of its own.
                QuotesKey.DeleteSubKey(QuotesKey.GetSubKeyNames(Index - 1))
            End If
        End Sub
        'This function returns the path of the application
        Public Function QuotesPath()
            ' Callers join file names to this result without adding a separator, such as the
            ' startup entry and the default quote file.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function
        'This function sets the autostart value of Quotes
        Public Function SetQuotesOnStartup(ByRef Start As Boolean) As Boolean
            Dim RunHandle, lResult As Integer
            Dim sPath As String
            ' The Run key is only opened, never created. The executable path serves as both value
            ' name and data, so turning autostart off deletes exactly the value added here.
            OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Run", RunHandle)
            sPath = AppDomain.CurrentDomain.BaseDirectory & "quotes.exe"
            If Start Then
                'Save autostart
                lResult = RegSetValueEx(RunHandle, sPath, 0, REG_SZ, sPath, Len(sPath))
            Else
                RegDeleteValue(RunHandle, sPath)
            End If
            ' lResult is set only when enabling, so disabling reports True. A failed write falls
            ' through and returns False, the default of Boolean.
            If lResult = ERROR_SUCCESS Then Return True
        End Function
        Public ReadOnly Property OutlookSignaturePath() As String
            Get
                Dim iValLen, iResult, iHandle As Integer
                Dim sValue, sBuffer As String
                ' Reads the AppData shell folder from the per-user registry and then appends the
                ' mail signature folder. Subtracting one from iValLen drops the terminating null,
                ' as in Read.
                OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders", iHandle)
                iValLen = 2000
                sBuffer = New String(Chr(0), iValLen)
                iResult = RegQueryValueEx(iHandle, "AppData", 0, REG_SZ, sBuffer, iValLen)
                sValue = Left(sBuffer, iValLen - 1) & "\Microsoft\Signatures\"
                Return sValue
            End Get
        End Property
        Public ReadOnly Property DefaultSignaturePath() As String
            Get
                ' Creates the folder on first use so callers can write into the returned path at
                ' once; the result always ends in a backslash.
                If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & CAppDataSignaturesPath) Then
                    Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & CAppDataSignaturesPath)
                End If
                Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & CAppDataSignaturesPath
            End Get
        End Property
        Public ReadOnly Property OutlookSignatures() As Collection
            Get
                Dim Results As New Collection
                Dim Files() As String
                Dim Filename As String = ""
                ' Files are sorted so that equal entries sit next to each other, and each name is
                ' added only when it differs from the one before. The collection holds full paths,
                ' and a missing folder gives an empty collection.
                If Directory.Exists(OutlookSignaturePath) Then
                    Files = Directory.GetFiles(OutlookSignaturePath)
                    Array.Sort(Files)
                    For Each sFile As String In Files
                        If sFile <> Filename Then Results.Add(sFile)
                        Filename = sFile
                    Next sFile
                End If
                Return Results
            End Get
        End Property
        'This function saves the path of a certain signature-file
        Public Function SetOutlookSignature(ByRef Filename As String)
            Dim Lresult, iIndex, iHandle As Integer
            Dim slen As Integer = 2000
            Dim sSubKey As String = New String(Chr(0), slen)
            Dim bStop As Boolean
            OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", iHandle)
            ' The loop runs only when the open left a nonzero handle in iHandle.
            If iHandle Then
                Do While Not bStop
                    ' The index starts at 0. The returned name is null-terminated in the reused
                    ' buffer and is cut at the first Chr(0).
                    Lresult = RegEnumKey(iHandle, iIndex, sSubKey, slen)
                    ' Any result other than ERROR_NO_MORE_ITEMS counts as a profile name, so the
                    ' index advances by one key per pass until the enumeration ends.
                    If Lresult <> ERROR_NO_MORE_ITEMS Then
                        iIndex = iIndex + 1
                        ' mQuotesHandle is repointed at a fixed subkey of each profile, so the
                        ' following Save writes the signature value there and not into the
                        ' settings key.
                        OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles\" & Left(sSubKey, InStr(1, sSubKey, Chr(0)) - 1) & "\0a0d020000000000c000000000000046", mQuotesHandle)
                        Save("001E0361", Filename)
                    Else
                        bStop = True
                    End If
                Loop
            End If
            ' Restores the shared handle to the settings key; without this step every later Read
            ' and Save would act on the last profile key.
            OpenRegKey(HKEYS.HKEY_CURRENT_USER, "software\Quotes", mQuotesHandle)
        End Function
        'This function saves the path of a certain signature-file for Outlook Express
        Public Sub SetOutlookExpressSignature(ByRef Filename As String)
            Dim slen As Integer = 2000
            Dim sSubKey As String = New String(Chr(0), slen)
            Dim Lresult As Integer
            Dim Identity As String
            Dim DefaultSig As String
            Dim KeySignature As RegistryKey

            ' Borrows the shared handle so that Read fetches the default identity from the
            ' Identities key. A missing value gives an empty identity through SetStandardValue.
            OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Identities", mQuotesHandle)
            Identity = Read("Default User ID")

            Dim NewHandle As Integer
            OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Identities\" & Identity & "\Software\Microsoft\Outlook Express\5.0", NewHandle)
            ' Sets the signature flags for that identity through a separate handle, so
            ' mQuotesHandle still points at Identities until the next open.
            Lresult = RegSetValueEx(NewHandle, "Signature Flags", 0, REG_DWORD, Chr(1), 4)
            ' Repoints the shared handle at the identity's signatures key, so the Read and Save
            ' calls below act there.
            OpenRegKeyWithoutCreate(HKEYS.HKEY_CURRENT_USER, "Identities\" & Identity & "\Software\Microsoft\Outlook Express\5.0\signatures", mQuotesHandle)
            DefaultSig = Read("Default Signature")
            ' With no default signature yet, the fixed name 00000000 is stored as the default and
            ' its subkey is created. RegCreateKey also leaves mQuotesHandle on that new subkey.
            If DefaultSig = "" Then
                DefaultSig = "00000000"
                Save("Default Signature", DefaultSig)
                Lresult = RegCreateKey(HKEYS.HKEY_CURRENT_USER, "Identities\" & Identity & "\Software\Microsoft\Outlook Express\5.0\signatures\" & DefaultSig, mQuotesHandle)
            End If
            ' The .NET API writes the entry's fields, and type is stored as a DWORD because 2 is
            ' an Integer.
            KeySignature = Registry.CurrentUser.OpenSubKey("Identities\" & Identity & "\Software\Microsoft\Outlook Express\5.0\signatures\" & DefaultSig, True)
            KeySignature.SetValue("file", Filename)
            KeySignature.SetValue("name", "Quotes signature")
            KeySignature.SetValue("text", "")
            KeySignature.SetValue("type", 2)
            ' Restores the shared handle to the settings key, as SetOutlookSignature does.
            OpenRegKey(HKEYS.HKEY_CURRENT_USER, "software\Quotes", mQuotesHandle)
        End Sub
        Public ReadOnly Property ThunderbirdProfiles() As Collection
            Get
                Dim Results As New Collection
                ' Each profile folder is returned with a trailing backslash so the signature
                ' methods can append user.js directly. A missing Profiles folder makes
                ' GetDirectories throw.
                Dim Dirs() As String = Directory.GetDirectories(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Thunderbird\Profiles")
                For Each sDir As String In Dirs
                    Results.Add(sDir & "\")
                Next sDir
                Return Results
            End Get
        End Property
        Public Sub SetThunderbirdSignature(ByVal Profile As String, ByVal SignatureFile As String)
            Dim Pos As Integer
            Dim Contents() As String
            Dim Reader As StreamReader
            Dim Writer As StreamWriter
            ' Backslashes are doubled because the path is written inside a quoted JavaScript
            ' string.
            Dim SearchString As String = SignatureFile.Replace("\", "\\")
            ' The relative form drops the first two characters and switches to forward slashes
            ' behind six parent steps from the profile folder. For example, C:\sig\a.txt becomes
            ' [ProfD]../../../../../../sig/a.txt.
            Dim RelSearchString As String = "[ProfD]../../../../../.." & SignatureFile.Replace("\", "/").Remove(0, 2)
            Dim IdentityFound As Boolean
            If File.Exists(Profile & "user.js") Then
                Reader = New StreamReader(Profile & "user.js")
                ' Lines are split on CRLF only, and Pos tracks the index of the current line
                ' because For Each provides none.
                Contents = Strings.Split(Reader.ReadToEnd, vbCrLf)
                Reader.Close()
                For Each Line As String In Contents
                    ' The sig_file-rel test must come before the sig_file test, because sig_file
                    ' also matches inside every sig_file-rel line.
                    If Line.IndexOf("mail.identity.id1.attach_signature") >= 0 Then
                        Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.attach_signature" & Chr(34) & ", true);"
                    ElseIf Line.IndexOf("mail.identity.id1.sig_file-rel") >= 0 Then
                        Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.sig_file-rel" & Chr(34) & ", " & Chr(34) & RelSearchString & Chr(34) & ");"
                        ' Only the relative entry marks the identity as configured, so a file with
                        ' sig_file but no sig_file-rel still gets all three lines appended.
                        IdentityFound = True
                    ElseIf Line.IndexOf("mail.identity.id1.sig_file") >= 0 Then
                        Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.sig_file" & Chr(34) & ", " & Chr(34) & SearchString & Chr(34) & ");"
                    End If
                    Pos += 1
                Next Line
                ' Grows the array by three slots after the last line. With 5 lines, Pos is 5 and
                ' the new upper bound of 7 leaves free indices 5, 6 and 7.
                If Not IdentityFound Then ReDim Preserve Contents(Pos + 2)
            Else
                ' Without a user.js, the three lines make up the whole new file, starting at Pos
                ' 0.
                ReDim Contents(2)
            End If
            If Not IdentityFound Then
                Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.attach_signature" & Chr(34) & ", true);"
                Pos += 1
                Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.sig_file" & Chr(34) & ", " & Chr(34) & SearchString & Chr(34) & ");"
                Pos += 1
                Contents(Pos) = "user_pref(" & Chr(34) & "mail.identity.id1.sig_file-rel" & Chr(34) & ", " & Chr(34) & RelSearchString & Chr(34) & ");"
            End If
            ' The file is rewritten whole and joined with CRLF, which also creates it when it was
            ' missing.
            Writer = New StreamWriter(Profile & "user.js")
            Writer.Write(Strings.Join(Contents, vbCrLf))
            Writer.Close()
        End Sub
        Public Sub RemoveThunderbirdSignature(ByVal Profile As String)
            Dim Pos As Integer
            Dim Contents() As String
            Dim NewContent() As String
            If File.Exists(Profile & "user.js") Then
                Dim Reader As New StreamReader(Profile & "user.js")
                Contents = Strings.Split(Reader.ReadToEnd, vbCrLf)
                Reader.Close()
                Dim Writer As StreamWriter

                For Each Line As String In Contents
                    ' Every line mentioning any of the three signature preferences for identity
                    ' id1 is dropped, whatever its value, and the other lines keep their order.
                    If Line.IndexOf("mail.identity.id1.attach_signature") >= 0 Then
                        'Omit line
                    ElseIf Line.IndexOf("mail.identity.id1.sig_file-rel") >= 0 Then
                        'Omit Line
                    ElseIf Line.IndexOf("mail.identity.id1.sig_file") >= 0 Then
                        'Omit Line
                    Else
                        ' The array grows by one slot per kept line, so Pos always equals the
                        ' number of lines kept.
                        ReDim Preserve NewContent(Pos)
                        NewContent(Pos) = Line
                        Pos += 1
                    End If
                Next Line

                ' When no line survives, NewContent was never dimensioned, and the file is deleted
                ' instead of being written empty.
                If NewContent Is Nothing = False Then
                    Writer = New StreamWriter(Profile & "user.js")
                    Writer.Write(Strings.Join(NewContent, vbCrLf))
                    Writer.Close()
                Else
                    File.Delete(Profile & "user.js")
                End If
            End If
        End Sub
        Private Function SetStandardValue(ByRef Name As String) As String
            Dim Value As String
            ' Names are matched case-insensitively. A name without a case leaves Value as Nothing,
            ' which Read turns into an empty string.
            Select Case LCase(Name)
                Case "quotefile"
                    ' The bundled quote file is the default only while no browsed file is stored;
                    ' otherwise quotefile stays empty and is not saved. The nested Read of an
                    ' unset name reaches this function again with no matching case, so it does not
                    ' recurse further.
                    If Read("BrowsedQuoteFile1") = "" Then
                        Value = AppDomain.CurrentDomain.BaseDirectory & "files\wisdom.txt"
                    End If
                Case "crlf"
                    Value = " - "
                Case "addclipboard"
                    Value = "ask"
                Case "createsignature"
                    Value = "ask"
                Case "quickshow"
                    Value = "false"
                Case "randomselect"
                    Value = "false"
                Case "order"
                    Value = "random"
                Case "position"
                    Value = "1"
                Case "scrtransition"
                    Value = "0"
                Case "scrtiming"
                    Value = "1"
                Case "scrinterval"
                    Value = "0"
                Case "password"
                    Value = ""
                Case "interval"
                    Value = "0"
                Case "language"
                    Value = "100"
                Case "autorun"
                    Value = "false"
                Case "firstrun"
                    Value = "true"
                Case "showdatafilesagain"
                    Value = "false"
                Case "hookwindowsq"
                    Value = "false"
            End Select
            ' A default is written back so that it persists. Empty defaults such as password are
            ' not saved, and Save would delete them anyway.
            If Value <> "" Then Save(Name, Value)
            Return Value
        End Function
    End Class
End Namespace

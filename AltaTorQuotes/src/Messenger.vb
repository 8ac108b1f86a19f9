Option Explicit On 
Option Strict On

''' <summary>
''' Shows text as the instant messenger's "now playing" status by sending WM_COPYDATA to each of its
''' UI manager windows.
''' </summary>
Public Class Messenger
    Private Const WM_COPYDATA As Short = &H4A
    Private Structure COPYDATASTRUCT
        Dim dwData As Integer
        Dim cbData As Integer
        Dim lpData As Integer
    End Structure
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As Integer
    'the objects pinned by VarPtr, released by SetMusicInfo once its messages are sent
    Private mPinned As New System.Collections.Generic.List(Of System.Runtime.InteropServices.GCHandle)
    ''' <summary>
    ''' Returns the address of o's data as an Integer, to fit the Integer lParam in the declarations
    ''' above. o stays pinned, and so in place, until SetMusicInfo releases it.
    ''' </summary>
    Private Function VarPtr(ByVal o As Object) As Integer
        Dim GC As System.Runtime.InteropServices.GCHandle
        'allocate a pinned memory to prevent the GC from moving an object in memory
        GC = System.Runtime.InteropServices.GCHandle.Alloc(o, System.Runtime.InteropServices.GCHandleType.Pinned)
        'using .NET marshalling services to retrieve the address of an object
        VarPtr = GC.AddrOfPinnedObject.ToInt32
        mPinned.Add(GC)
    End Function
    ''' <summary>
    ''' Errors are swallowed, so showing a quote never throws to the caller. With the default format
    ''' "{1} - {0}", the status reads "Author - Quote".
    ''' </summary>
    Public Sub Quote(ByRef Author As String, ByVal Quote As String)
        Try
            Me.SetMusicInfo(Author, "", Quote)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub ClearQuote()
        Try
            ' Show = False sends 0 in the Show field, and the empty artist and title clear the
            ' text.
            Me.SetMusicInfo("", "", "", , , False)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub SetMusicInfo(ByRef r_sArtist As String, ByRef r_sAlbum As String, ByRef r_sTitle As String, Optional ByRef r_sWMContentID As String = Nothing, Optional ByRef r_sFormat As String = "{1} - {0}", Optional ByRef r_bShow As Boolean = True)
        'Build String Format
        'Property Format   Description
        '0 	            State - The state should be one of the following values, and can be expanded upon later:
        '                       "" or "Stopped"	= Not Playing
        '                       "Playing"	= Playing
        '                       "Paused"	= Paused
        '                       Pass in r_sArtist = "0", r_sAlbum = "Stopped", r_sTitle = "0" to cause a Stopped state
        '                       
        '1 	            Show - A flag (0 = False or 1 = True) that indicates whether the client wants the artist and title to display in the multi-user context. Pass in r_bShow = False to cause Show=False.
        '2        	    Type - A string that specifies the type of media on which the message is based:
        '                       "Music" = Music or audio of any kind.
        '                       "Games" = Game information.
        '                       "IM" = Instant Message (IM) information.
        '                       "Unknown" = Not defined.
        '3 	            Format - A string that specifies how the client wants the data in the following properties to be formatted. Any/Every occurance of:
        '                       {0} will be substituted with Title (property 6)
        '                       {1} will be substituted with Artist (property 4)
        '                       {2} will be substituted with Album (property 8)
        '                       {3} will be substituped with Genre (property 10)
        '                       Pass in r_sFormat = "{0} [Artist={1}; Title{0}; Album={2}]" to cause user specified Format
        '4 	            Artist
        '5 	            Album
        '6 	            Title
        '7 	            Rating
        '8 	            Year
        '9 	            Genre
        '10 	            Lyrics
        '11 	            Comment
        '12 	            MCN (Media Catalog Number)
        '13 	            ISRC (International Standard Recording Code)
        '14 	            UPC (Universal Product Code)
        '15 	            cdDBID (CDDB Identifier)
        '16 	            Track Number
        '17 	            Length
        '18 	            Bit Rate
        '19 	            Sample Rate
        '20 	            WM/WMCollectionID
        '21 	            WM/WMCollectionGroupID
        '22 	            WM/WMContentID
        '23       	    Sound Resource - A string that specifies the location of the sound source, typically a URL. For more information about how this applies to a property change, see On OnChanged Method.
        '24 	            Video Resource - A string that specifies the location of the video source, typically a URL. For more information about how this applies to a property change, see OnChanged Method.
        '25 	            Image Resource - A string that specifies the location of the image source, typically a URL. For more information about how this applies to a property change, see OnChanged Method.
        '26 	            Producer - A string that specifies the author of the media. It is intended to provide necessary information to assist the Attribution feature of Mobile Media Metadata (A/V Core Profile).
        '27 	            Publisher - A string that specifies the publisher of the media. It is intended to provide necessary information to assist the Attribution feature of Mobile Media Metadata (A/V Core Profile).

        Dim sNewString As String
        Dim copyQstring As COPYDATASTRUCT

        ' VB has no escape sequences, so each "\0" is the two characters backslash and zero, not a
        ' null character. The fields follow the property order listed above: type, show, format,
        ' then artist, title, album and content id.
        sNewString = "\0" & "Music" & "\0" _
                   & Math.Abs(CInt(r_bShow)).ToString & "\0" _
                   & r_sFormat & "\0" _
                   & r_sArtist & "\0" _
                   & r_sTitle & "\0" _
                   & r_sAlbum & "\0" _
                   & r_sWMContentID & "\0" _
                   & vbNullChar

        With copyQstring
            .dwData = 1351
            .lpData = VarPtr(sNewString)
            ' The byte count is two per character because .NET strings are UTF-16. A 40-character
            ' string gives cbData 80.
            .cbData = Len(sNewString) * 2
        End With
        Dim hWnd As Integer
        Try
            Do
                ' Passing the previous handle as hWnd2 continues the search after it, so every
                ' matching window gets the message. The loop ends when FindWindowEx returns 0.
                hWnd = FindWindowEx(0, hWnd, "MsnMsgrUIManager", Nothing)
                If hWnd > 0 Then
                    SendMessage(hWnd, WM_COPYDATA, 0, VarPtr(copyQstring))
                End If
            Loop Until hWnd = 0
        Finally
            'the string and the structures stay pinned until every window has read them
            For Each Pinned As System.Runtime.InteropServices.GCHandle In mPinned
                Pinned.Free()
            Next
            mPinned.Clear()
        End Try
    End Sub
End Class

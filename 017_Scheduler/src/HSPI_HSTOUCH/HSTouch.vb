' MusicAPI forwards transport, volume, shuffle and playlist commands to a media plugin interface,
' and turns library queries into string arrays whose entries are a title, character 31, then a
' key. Library lookups first build a generic query through GetBasicMatch and AddQueryData and send
' it to GetMatch. They fall back to the plugin's LibGet* calls only when that query returns
' Nothing, and give fallback entries a key of "0" where no key is available. SpeakerClient
' implements IFromSpeaker: Init reads stored credentials, connects to the speech host and keeps
' the returned client id, which DisconnectNow later releases. Its speech, wave-file and listen
' requests are relayed to the HSTouch server under client_name, while most other members return
' default values.
Imports System.Net
Imports System.Net.Sockets

Namespace HSPI_HSTOUCH

    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class MusicAPI

        Dim bPlayerMute As Boolean
        Dim bShuffle As Boolean
        Dim bRepeat As Boolean
        Dim iVolume As Integer
        Dim iPlayerPosition As Integer
        Dim iPlayerState As Integer
        Dim sCurrentTrack As String
        Dim sCurrentStreamTitle As String
        Dim sCurrentAlbum As String
        Dim sCurrentArtist As String
        Dim sCurrentAlbumArtPath As String


        ''' <summary>
        ''' The plugin reference every command and query goes through, assigned once in New; if New
        ''' received Nothing, any member that uses it raises a NullReferenceException.
        ''' </summary>
        Dim MusicClient As HomeSeerAPI.IMediaAPI_HS
        Dim WithEvents clientMediaCallback As HSCF.Communication.ScsServices.Client.IScsServiceClient(Of HomeSeerAPI.IMediaAPI_HS)

        Public Function GetMatch(QData As HomeSeerAPI.Query_Object) As HomeSeerAPI.Response_Object
            GetMatch = MusicClient.GetMatch(QData)
        End Function

        ''' <summary>
        ''' Selects which plugin and instance the media interface acts on; an omitted instance is
        ''' passed as an empty string.
        ''' </summary>
        Sub SetPlugin(PluginName As String, Optional PluginInstance As String = "")
            MusicClient.SetPlugin(PluginName, PluginInstance)
            Exit Sub
        End Sub

        Public Sub Play()
            ' Exceptions from the plugin are caught and dropped here, so Play and PlayIfPaused
            ' never throw. StartPlay makes the same call without this guard and lets exceptions
            ' reach the caller.
            Try
                MusicClient.Play(Nothing)
            Catch ex As Exception
                Dim sError As String
                sError = ex.Message

            End Try

        End Sub

        Public Sub Pause()
            MusicClient.Pause()
        End Sub

        Public Sub PlayIfPaused()
            ' PlayerState queries the plugin on each read, so the check uses the live state rather
            ' than a cached one.
            If PlayerState = 2 Then Play()
        End Sub

        Public Sub PauseIfPlaying()
            ' Goes through Pause, which has no exception guard, unlike PlayIfPaused.
            If PlayerState = 1 Then Pause()
        End Sub

        Public Sub StopPlay()
            MusicClient.Halt()
        End Sub

        Public Sub TrackNext()
            ' SkipTracks takes a relative count: +1 here moves forward one track, -1 in TrackPrev
            ' moves back one.
            MusicClient.SkipTracks(1)
        End Sub

        Public Sub TrackPrev()
            MusicClient.SkipTracks(-1)
        End Sub

        Public Sub StartPlay()
            MusicClient.Play(Nothing)
        End Sub

        Public Sub VolumeUp()
            ' A relative step of 10 from the current level, unlike the Volume property setter,
            ' which sets an exact value.
            MusicClient.AdjustVolume(10, HomeSeerAPI.eVolumeDirection.Up)
        End Sub

        Public Sub VolumeDown()
            MusicClient.AdjustVolume(10, HomeSeerAPI.eVolumeDirection.Down)
        End Sub

        Public Sub Mute()
            MusicClient.Mute(HomeSeerAPI.mute_modes.Muted)
        End Sub

        Public Sub UnMute()
            MusicClient.Mute(HomeSeerAPI.mute_modes.NonMuted)
        End Sub

        Public Sub ShuffleToggle()
            ' Only a reported value of 1 switches to NotShuffled; any other value, including 0,
            ' switches to Shuffled.
            If MusicClient.Shuffled = 1 Then
                MusicClient.Shuffle(HomeSeerAPI.shuffle_modes.NotShuffled)
            Else
                MusicClient.Shuffle(HomeSeerAPI.shuffle_modes.Shuffled)
            End If
        End Sub


        Public Sub SkipToTrack(TrackName As String)
            MusicClient.SkipToTrack(TrackName)
        End Sub


        ''' <summary>
        ''' Matches on artist, album and genre only, with no title, so every track fitting those
        ''' three fields is added.
        ''' </summary>
        Public Sub AddTrackToCurrentPlaylist(artist As String, album As String, genre As String)
            Dim MatchInfo As HomeSeerAPI.Play_Match_Info = New HomeSeerAPI.Play_Match_Info
            Dim ByRef_Playlist_Entry As HomeSeerAPI.Playlist_Entry = New HomeSeerAPI.Playlist_Entry()

            MatchInfo.L2_Artist = artist
            MatchInfo.L3_Album = album
            MatchInfo.L1_Genre = genre

            ' The entry carries key 0 and no name into Playlist_Add_Matched_Tracks.
            ByRef_Playlist_Entry.Playlist_Key = 0
            MusicClient.Playlist_Add_Matched_Tracks(ByRef_Playlist_Entry, MatchInfo)
        End Sub

        Public Sub ClearCurrentPlaylist()
            ' Playback is halted before the list is cleared, so the plugin is not playing from a
            ' list while it is emptied.
            MusicClient.Halt()
            MusicClient.CurrentPlayListClear()
        End Sub


        ''' <summary>
        ''' Positional mapping: Parm1 is the artist, Parm2 the album, Parm3 the playlist, Parm4 the
        ''' genre and Parm5 the title.
        ''' </summary>
        Public Sub PlayMusic(ByVal Parm1 As String, ByVal Parm2 As String, ByVal Parm3 As String, ByVal Parm4 As String, _
                             ByVal Parm5 As String, ByVal Parm6 As String, ByVal Parm7 As String, ByVal Parm8 As String)
            Dim MatchInfo As HomeSeerAPI.Play_Match_Info = New HomeSeerAPI.Play_Match_Info

            MatchInfo.L2_Artist = Parm1
            MatchInfo.L3_Album = Parm2
            MatchInfo.Playlist = Parm3
            MatchInfo.L1_Genre = Parm4
            ' VB string comparison treats Nothing as equal to "", so a null title also takes the
            ' Parm8 path; for example, Parm5 = "" and Parm8 = "Evening" gives the title "Evening".
            If Parm5 <> "" Then
                MatchInfo.L4_Title = Parm5
            Else
                MatchInfo.L4_Title = Parm8 'if title empty, try passing in the play List name bug 2298
            End If
            ' Restricts the match to music entries.
            MatchInfo.Lib_Media_Type = HomeSeerAPI.eLib_Media_Type.Music


            MusicClient.PlayMatch(MatchInfo)
        End Sub

        ''' <summary>
        ''' Unlike the other LibGet* functions, this goes straight to the plugin without trying
        ''' GetMatch first.
        ''' </summary>
        Public Function LibGetTracks(Artist As String, Album As String, Genre As String) As String()
            Dim TrackArray As HomeSeerAPI.Lib_Entry_Key() = MusicClient.LibGetTracks(Artist, Album, Genre, 0)
            ' Sized to the same upper bound as the result; an empty result has upper bound -1, so
            ' this yields a zero-length array and the loop below does not run.
            Dim WebArray(TrackArray.GetUpperBound(0)) As String
            For x = 0 To TrackArray.GetUpperBound(0)
                ' Prefers the string key and falls back to the numeric key: Title "Song" with sKey
                ' "" and iKey 42 becomes "Song", character 31, "42".
                If TrackArray(x).sKey <> "" Then
                    WebArray(x) = TrackArray(x).Title + ChrW(31) + TrackArray(x).sKey
                Else
                    WebArray(x) = TrackArray(x).Title + ChrW(31) + TrackArray(x).iKey.ToString
                End If
            Next
            Return WebArray
        End Function

        ''' <summary>
        ''' Appends one Query_Data, holding a single-element Data array, to the end of
        ''' QObject.QueryData.
        ''' </summary>
        Sub AddQueryData(ByRef QObject As HomeSeerAPI.Query_Object, Value As String, DataType As Integer)
            Dim NewData As HomeSeerAPI.Query_Data = New HomeSeerAPI.Query_Data
            Dim NewLimit As Integer
            ' NewLimit stays 0 when there is no array yet, so the first call creates a one-element
            ' array. With two existing entries, NewLimit is 2: the array grows to length 3 and the
            ' new item goes at index 2.
            If QObject.QueryData IsNot Nothing Then
                NewLimit = QObject.QueryData.Length

            End If
            NewData.Data = New String(0) {}
            NewData.Data(0) = Value
            NewData.DataType = DataType
            ReDim Preserve QObject.QueryData(NewLimit)
            QObject.QueryData(NewLimit) = NewData

        End Sub

        ''' <summary>
        ''' Sends up to four value/type filters plus one requested response type to GetMatch, and
        ''' flattens the reply into "Title&lt;31&gt;Key" strings. It returns Nothing when the reply
        ''' has no data, and the LibGet* callers treat that as the signal to fall back. An omitted
        ''' data type defaults to the enum's zero value.
        ''' </summary>
        Function GetBasicMatch(ResponseType As HomeSeerAPI.eQRDataType, Optional Data1 As String = "", Optional DataType1 As HomeSeerAPI.eQRDataType = Nothing,
                               Optional Data2 As String = "", Optional Datatype2 As HomeSeerAPI.eQRDataType = Nothing, _
                               Optional Data3 As String = "", Optional Datatype3 As HomeSeerAPI.eQRDataType = Nothing, _
                               Optional Data4 As String = "", Optional Datatype4 As HomeSeerAPI.eQRDataType = Nothing) As String()

            Dim ReturnArray As String() = Nothing
            Dim QueryObject As HomeSeerAPI.Query_Object = New HomeSeerAPI.Query_Object
            Dim ResponseTypes(0) As HomeSeerAPI.eQRDataType
            Dim Return_Object As HomeSeerAPI.Response_Object

            QueryObject = New HomeSeerAPI.Query_Object

            ' Empty values are skipped rather than sent as blank filters, and the remaining
            ' filters are packed in order. For example, an empty Data2 with a set Data3 puts
            ' Data3's filter at index 1.
            If Data1 <> "" Then Call AddQueryData(QueryObject, Data1, DataType1)
            If Data2 <> "" Then Call AddQueryData(QueryObject, Data2, Datatype2)
            If Data3 <> "" Then Call AddQueryData(QueryObject, Data3, Datatype3)
            If Data4 <> "" Then Call AddQueryData(QueryObject, Data4, Datatype4)

            ' Exactly one response type is requested per query.
            ResponseTypes(0) = ResponseType
            QueryObject.ResponseData = ResponseTypes

            Return_Object = MusicClient.GetMatch(QueryObject)

            If Not IsDBNull(Return_Object) Then
                If Return_Object.Data IsNot Nothing Then
                    ' An empty data array also leaves ReturnArray as Nothing, so callers fall back
                    ' instead of receiving an empty list.
                    If Return_Object.Data.Length > 0 Then
                        ReDim ReturnArray(Return_Object.Data.GetUpperBound(0))
                        For i As Integer = 0 To Return_Object.Data.GetUpperBound(0)
                            ' The key is converted with CStr, so numeric keys appear as digits
                            ' after the separator.
                            Dim ReturnString As String = Return_Object.Data(i).Title + ChrW(31) + CStr(Return_Object.Data(i).Key)
                            ReturnArray(i) = ReturnString
                        Next
                    End If
                End If
            End If

            Return ReturnArray
        End Function

        ''' <summary>
        ''' An empty artist or genre adds no filter, so passing both empty asks for every album.
        ''' </summary>
        Public Function LibGetAlbums(Artist As String, Genre As String) As String()

            Dim AlbumArray As String() = Nothing
            AlbumArray = GetBasicMatch(HomeSeerAPI.eQRDataType.Album, Artist, HomeSeerAPI.eQRDataType.Artist, Genre, HomeSeerAPI.eQRDataType.Genre)
            If AlbumArray Is Nothing Then
                ' Fallback results have no key, so "0" is appended to keep the same two-part
                ' format as GetMatch results: "Blue" becomes "Blue", character 31, "0".
                AlbumArray = MusicClient.LibGetAlbums(Artist, Genre, 0)
                If AlbumArray IsNot Nothing AndAlso AlbumArray.Length > 0 Then
                    For i As Integer = 0 To AlbumArray.GetUpperBound(0)
                        AlbumArray(i) = AlbumArray(i) + ChrW(31) + "0"
                    Next
                End If
            End If
            Return AlbumArray
        End Function

        Public Function LibGetArtists(Album As String, Genre As String) As String()

            ' Same query-then-fallback pattern as LibGetAlbums, filtered by album and genre.
            Dim ArtistArray As String() = GetBasicMatch(HomeSeerAPI.eQRDataType.Artist, Album, HomeSeerAPI.eQRDataType.Album, Genre, HomeSeerAPI.eQRDataType.Genre)
            If ArtistArray Is Nothing Then
                ArtistArray = MusicClient.LibGetArtists(Album, Genre, 0)
                If ArtistArray IsNot Nothing AndAlso ArtistArray.Length > 0 Then
                    For i As Integer = 0 To ArtistArray.GetUpperBound(0)
                        ArtistArray(i) = ArtistArray(i) + ChrW(31) + "0"
                    Next
                End If
            End If
            Return ArtistArray
        End Function

        Public Function LibGetGenres() As String()

            ' No filters are passed, so the query asks for every genre.
            Dim GenreArray As String() = GetBasicMatch(HomeSeerAPI.eQRDataType.Genre)

            If GenreArray Is Nothing Then
                GenreArray = MusicClient.LibGetGenres(0)
                If GenreArray IsNot Nothing AndAlso GenreArray.Length > 0 Then
                    For i As Integer = 0 To GenreArray.GetUpperBound(0)
                        GenreArray(i) = GenreArray(i) + ChrW(31) + "0"
                    Next
                End If
            End If

            Return GenreArray

        End Function

        Public Function LibGetPlaylistTracks(Playlist_Name As String) As String()

            ' Filters tracks by playlist name through GetMatch first.
            Dim TrackArray As String() = GetBasicMatch(HomeSeerAPI.eQRDataType.Track, Playlist_Name, HomeSeerAPI.eQRDataType.Playlist)
            If TrackArray Is Nothing Then
                Dim Playlist_Entry As HomeSeerAPI.Playlist_Entry = New HomeSeerAPI.Playlist_Entry
                Playlist_Entry.Playlist_Name = Playlist_Name
                Dim Lib_Entry_Array() As HomeSeerAPI.Lib_Entry = MusicClient.LibGetPlaylistTracks(Playlist_Entry)
                If Lib_Entry_Array IsNot Nothing AndAlso Lib_Entry_Array.Length > 0 Then
                    ReDim TrackArray(Lib_Entry_Array.GetUpperBound(0))
                    For i As Integer = 0 To Lib_Entry_Array.GetUpperBound(0)
                        ' Unlike the album, artist and genre fallbacks, this fallback has real
                        ' keys, so each entry gets the track's numeric key instead of "0".
                        TrackArray(i) = Lib_Entry_Array(i).Title + ChrW(31) + Lib_Entry_Array(i).Key.iKey.ToString
                    Next
                End If
            End If
            Return TrackArray
        End Function

        Public Function LibGetPlaylists() As String()
            Dim PlayListArray As String() = GetBasicMatch(HomeSeerAPI.eQRDataType.Playlist)
            If PlayListArray Is Nothing Then
                Dim Playlist_Entry_Array() As HomeSeerAPI.Playlist_Entry = MusicClient.LibGetPlaylists(0)
                If Playlist_Entry_Array IsNot Nothing AndAlso Playlist_Entry_Array.Length > 0 Then
                    ReDim PlayListArray(Playlist_Entry_Array.GetUpperBound(0))
                    For i As Integer = 0 To Playlist_Entry_Array.GetUpperBound(0)
                        ' Playlist entries are given key "0", matching the other keyless
                        ' fallbacks.
                        PlayListArray(i) = Playlist_Entry_Array(i).Playlist_Name + ChrW(31) + "0"
                    Next
                End If
            End If
            Return PlayListArray
        End Function

        ''' <summary>
        ''' Makes one LibGetEntry call per queued track on top of the CurrentPlayList call, so a
        ''' list of N tracks costs N + 1 plugin calls. The output array index matches the queue
        ''' position.
        ''' </summary>
        Friend Function GetCurrentPlaylist() As Module1.track_desc()
            Dim track_array As HomeSeerAPI.Lib_Entry_Key() = MusicClient.CurrentPlayList()
            Dim track_list(track_array.GetUpperBound(0)) As Module1.track_desc
            For i As Integer = 0 To track_array.GetUpperBound(0)
                Dim LibEntry As HomeSeerAPI.Lib_Entry = MusicClient.LibGetEntry(track_array(i))
                track_list(i).album = LibEntry.Album
                track_list(i).artist = LibEntry.Artist
                ' Length is stored as the seconds count converted to text.
                track_list(i).length = CStr(LibEntry.LengthSeconds)
                track_list(i).name = LibEntry.Title
                track_list(i).key = LibEntry.Key.iKey.ToString
            Next
            Return track_list
        End Function

        ''' <summary>
        ''' Stores the plugin reference that every later call goes through.
        ''' </summary>
        Sub New(plug As HomeSeerAPI.IMediaAPI_HS)

            Try


                MusicClient = plug

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Both accessors go straight to the plugin, so the value read back is whatever the plugin
        ''' reports after the set.
        ''' </summary>
        Public Property PlayerMute As HomeSeerAPI.mute_modes
            Get
                Return MusicClient.Muted
            End Get
            Set(value As HomeSeerAPI.mute_modes)
                MusicClient.Mute(value)
            End Set
        End Property

        Public Property Shuffle As HomeSeerAPI.shuffle_modes
            Get
                Return MusicClient.Shuffled
            End Get
            Set(value As HomeSeerAPI.shuffle_modes)
                MusicClient.Shuffle(value)
            End Set
        End Property

        Public Property Repeat As HomeSeerAPI.repeat_modes
            Get
                Return MusicClient.Repeating
            End Get
            Set(value As HomeSeerAPI.repeat_modes)
                MusicClient.Repeat(value)
            End Set
        End Property

        Public Property Volume As Integer
            Get
                Return MusicClient.Volume
            End Get
            Set(value As Integer)
                ' Exact makes the value an absolute level, in contrast to the fixed steps of 10
                ' used by VolumeUp and VolumeDown.
                MusicClient.AdjustVolume(value, HomeSeerAPI.eVolumeDirection.Exact)
            End Set
        End Property

        Public Property PlayerPosition As Integer
            Get
                Return MusicClient.PlayerPosition
            End Get
            Set(value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Converts the plugin's State to an integer; PlayIfPaused and PauseIfPlaying compare
        ''' against this value.
        ''' </summary>
        Public ReadOnly Property PlayerState As Integer

            Get
                Return CInt(MusicClient.State)
            End Get
        End Property

        Public ReadOnly Property CurrentTrack As String
            Get
                ' Only the key record from CurrentlyPlaying is needed for the title, so there is
                ' no second library lookup here.
                Dim track As HomeSeerAPI.Lib_Entry_Key = MusicClient.CurrentlyPlaying()
                sCurrentTrack = track.Title
                Return sCurrentTrack
            End Get
        End Property

        Public ReadOnly Property CurrentStreamTitle As String
            Get
                ' Returns the same value as CurrentTrack, costing another plugin call.
                Return CurrentTrack
            End Get
        End Property
        Public ReadOnly Property CurrentAlbum As String
            Get
                ' Needs a second call to fetch the full library entry from the playing key.
                ' CurrentArtist and CurrentAlbumArtPath repeat both calls, so reading all three
                ' properties means six separate plugin lookups.
                Dim track_desc As HomeSeerAPI.Lib_Entry_Key = MusicClient.CurrentlyPlaying()
                Dim track As HomeSeerAPI.Lib_Entry = MusicClient.LibGetEntry(track_desc)
                sCurrentAlbum = track.Album
                Return sCurrentAlbum
            End Get
        End Property

        Public ReadOnly Property CurrentArtist As String
            Get
                Dim track_desc As HomeSeerAPI.Lib_Entry_Key = MusicClient.CurrentlyPlaying()
                Dim track As HomeSeerAPI.Lib_Entry = MusicClient.LibGetEntry(track_desc)
                sCurrentArtist = track.Artist
                Return sCurrentArtist
            End Get
        End Property

        Public ReadOnly Property CurrentAlbumArtPath As String
            Get
                Dim track_desc As HomeSeerAPI.Lib_Entry_Key = MusicClient.CurrentlyPlaying()
                Dim track As HomeSeerAPI.Lib_Entry = MusicClient.LibGetEntry(track_desc)

                sCurrentAlbumArtPath = track.Cover_path
                Return sCurrentAlbumArtPath
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Class for handling speaker service clients
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class SpeakerClient
        Implements HomeSeerAPI.IFromSpeaker

        ''' <summary>
        ''' Speech host set in Init and cleared in DisconnectNow; Recognize calls through it, so it
        ''' needs a successful Init first.
        ''' </summary>
        Public gSpeakHost As HomeSeerAPI.ISpeechAPI
        Public Const SPEAKER_INTERFACE_VERSION As Int16 = 10
        ''' <summary>
        ''' Identifies which HSTouch client receives speech and listen actions; Init does not set
        ''' it, so it must be assigned before speech is relayed.
        ''' </summary>
        Public client_name As String = "" 'The name of the client
        ''' <summary>
        ''' Passed to ConnectLocal, so it must be set before Init to be reported to the speech host.
        ''' </summary>
        Public client_ip As String = ""  'The IP address of the client
        Dim host As String = "Local" 'The Localhost (where speech service is)
        ''' <summary>
        ''' Holds the id returned by ConnectLocal and is handed back to DisconnectLocal; it stays 0
        ''' until a connection succeeds.
        ''' </summary>
        Dim client_id As Long 'The ID of this client connection

        ''' <summary>
        ''' Returns True only when ConnectLocal replies with a numeric id. A non-numeric reply, or
        ''' any exception, returns False.
        ''' </summary>
        Public Function Init(instance As String) As Boolean Implements HomeSeerAPI.IFromSpeaker.Init

            Global_Vars.hsiface.WriteLog("HSTouch Server", "Connecting speaker client to HomeSeer IP " & Global_Vars2.gHostIP)
            Console.WriteLine("Connecting speaker client to HomeSeer IP " & Global_Vars2.gHostIP)
            Try
                ' Replaces the "Local" default, and Recognize later sends this name with each
                ' phrase.
                host = Global_Vars2.gThisHostName

                gSpeakHost = Global_Vars2.gSpeech.REMSpeech
                Dim msg As String = ""
                Dim ssuser As String = Global_Utils.GetSettingWithFile("", "Settings", "speakeruser", "default", "")
                Dim sspass As String = Global_Utils.GetSettingWithFile("", "Settings", "speakerpass", "default", "")
                ' The stored password is hex-decoded and then decrypted. If either step yields an
                ' empty string, the stored value is used unchanged.
                If sspass <> "" Then
                    Dim A As String = Global_Utils.DecodeHex(sspass, Nothing)
                    If A <> "" Then
                        A = CryptoAPI.DecryptData(A, Global_Vars2.CRYPTO_PW, "", "")
                        If A <> "" Then sspass = A
                    End If
                End If
                ' Passing Me registers this object as the callback the speech host uses to reach
                ' this client.
                msg = gSpeakHost.ConnectLocal(host, instance, client_ip, ssuser, sspass, Me)
                If IsNumeric(msg) Then
                    client_id = Convert.ToInt64(msg)
                Else
                    ' An empty reply fails without writing to the log; only a non-empty message is
                    ' logged.
                    If msg <> "" Then
                        Global_Vars.hsiface.WriteLog("HSTouch Server", "Error, Unable to connect speaker client interface: " + msg)
                    End If
                    ' Releases the host reference on failure; client_id still holds its earlier
                    ' value here, which is 0 if no connection ever succeeded.
                    DisconnectNow()
                    Return False
                End If

            Catch ex As Exception
                Console.WriteLine("HSTouch error connecting speaker client: " + ex.Message)
                Return False
            End Try

            Return True
        End Function

        Public Function Recognize(phrase As String, instance As String) Implements HomeSeerAPI.IFromSpeaker.Recognize
            ' Sends the host name set in Init along with the phrase and instance.
            Return gSpeakHost.RecognizeRaw(phrase, host, instance)
        End Function

        ''' <summary>
        ''' Looks for and retrieves an address of the given family from the host entry.
        ''' </summary>
        ''' <returns>The first address of the given family, or the first address of the host if none matches</returns>
        Private Function GetIPv4_6(ByVal ipHostInfo As IPHostEntry, ByVal AddrFamily As AddressFamily) As IPAddress
            Dim lp As Integer
            ' Defaults to the first address, so the result is never empty when no address matches
            ' the family; an empty AddressList raises an IndexOutOfRangeException here.
            GetIPv4_6 = ipHostInfo.AddressList(0)
            For lp = 0 To UBound(ipHostInfo.AddressList)
                If ipHostInfo.AddressList(lp).AddressFamily = AddrFamily Then
                    GetIPv4_6 = ipHostInfo.AddressList(lp)
                    Exit For
                End If
            Next lp
        End Function

        ''' <summary>
        ''' Clearing gSpeakHost makes repeat calls do nothing, and any error from the host during
        ''' disconnect is swallowed.
        ''' </summary>
        Private Sub DisconnectNow()
            Try
                If (gSpeakHost IsNot Nothing) Then
                    gSpeakHost.DisconnectLocal(client_id)
                    gSpeakHost = Nothing
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Function Disconnect() As Boolean Implements HomeSeerAPI.IFromSpeaker.Disconnect
            DisconnectNow()
            ' Nothing converted to Boolean is False, so this always reports False.
            Return Nothing
        End Function

        ''' <summary>
        ''' These members return Nothing, which becomes 0, False or a null string depending on the
        ''' declared return type.
        ''' </summary>
        Public Function GetListenMode() As Integer Implements HomeSeerAPI.IFromSpeaker.GetListenMode
            Return Nothing
        End Function

        Public Function GetListenStatus() As Boolean Implements HomeSeerAPI.IFromSpeaker.GetListenStatus
            Return Nothing
        End Function

        Public Function GetMuteStatus() As Boolean Implements HomeSeerAPI.IFromSpeaker.GetMuteStatus
            Return Nothing
        End Function

        Public Function GetPauseStatus() As Short Implements HomeSeerAPI.IFromSpeaker.GetPauseStatus
            Return Nothing
        End Function

        Public Function GetVoiceName() As String Implements HomeSeerAPI.IFromSpeaker.GetVoiceName
            Return Nothing
        End Function

        Public Function GetVolume() As Integer Implements HomeSeerAPI.IFromSpeaker.GetVolume
            Return Nothing
        End Function

        ''' <summary>
        ''' Always reports not busy.
        ''' </summary>
        Public Function IsBusy() As Boolean Implements HomeSeerAPI.IFromSpeaker.IsBusy
            Return False
        End Function

        Public Function MEDIAFunction(operation As HomeSeerAPI.media_operation_values, p As String) As String Implements HomeSeerAPI.IFromSpeaker.MEDIAFunction
            ' A Check request gets the text "False"; every other operation gets an empty string.
            Select Case operation
                Case HomeSeerAPI.media_operation_values.Check
                    Return False.ToString
                Case Else
                    Return ""
            End Select
        End Function

        Public Function MEDIAPlay(filename As String, fsize As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.MEDIAPlay
            Return Nothing
        End Function

        Public Sub MuteAudio() Implements HomeSeerAPI.IFromSpeaker.MuteAudio

        End Sub

        Public Sub PauseAudio() Implements HomeSeerAPI.IFromSpeaker.PauseAudio

        End Sub

        Public Sub PlayWaveFile(fname As String, fsize As Integer) Implements HomeSeerAPI.IFromSpeaker.PlayWaveFile
            ' Uses the same Speak path as SpeakText, differing only by the "FILE:" prefix on the
            ' file name; fsize is not sent.
            Global_Vars2.HST_Server.Speak("FILE:" + fname, client_name)
        End Sub

        Public Function SendMessage(message As String, showballoon As Boolean) As Integer Implements HomeSeerAPI.IFromSpeaker.SendMessage
            Return Nothing
        End Function

        Public Function SetListenMode(mode As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.SetListenMode
            Return Nothing
        End Function

        Public Sub SetSpeaker(speaker_name As String) Implements HomeSeerAPI.IFromSpeaker.SetSpeaker

        End Sub

        Public Function SetSpeakingSpeed(speed As Integer) As Integer Implements HomeSeerAPI.IFromSpeaker.SetSpeakingSpeed
            Return Nothing
        End Function

        Public Function SetVoice(voice As String) As Short Implements HomeSeerAPI.IFromSpeaker.SetVoice
            Return Nothing
        End Function

        Public Sub SetVolume(vol As Integer) Implements HomeSeerAPI.IFromSpeaker.SetVolume

        End Sub

        Public Sub SetVRState(state As String) Implements HomeSeerAPI.IFromSpeaker.SetVRState

        End Sub

        Public Sub SpeakText(speaktxt As String, wait As Boolean) Implements HomeSeerAPI.IFromSpeaker.SpeakText
            ' Sends the text to the client named client_name.
            Global_Vars2.HST_Server.Speak(speaktxt, client_name)
        End Sub

        Public Sub SpeakToFile(txt As String, fname As String, Optional voice As String = "") Implements HomeSeerAPI.IFromSpeaker.SpeakToFile

        End Sub

        ''' <summary>
        ''' The only listen control that reaches the server; StopListen and the audio controls below
        ''' do nothing.
        ''' </summary>
        Public Sub StartListen() Implements HomeSeerAPI.IFromSpeaker.StartListen
            Global_Vars2.HST_Server.ClientAction(103, client_name, "", "")

        End Sub

        Public Sub StopListen() Implements HomeSeerAPI.IFromSpeaker.StopListen

        End Sub

        Public Sub StopSpeaking() Implements HomeSeerAPI.IFromSpeaker.StopSpeaking

        End Sub

        Public Sub UnMuteAudio() Implements HomeSeerAPI.IFromSpeaker.UnMuteAudio

        End Sub

        Public Sub UnPauseAudio() Implements HomeSeerAPI.IFromSpeaker.UnPauseAudio

        End Sub

        Public Sub VRChanged() Implements HomeSeerAPI.IFromSpeaker.VRChanged

        End Sub

        Public Sub AudioPlayDone() Implements HomeSeerAPI.IFromSpeaker.AudioPlayDone

        End Sub

        Public Sub UpdateStatusLine(txt As String) Implements HomeSeerAPI.IFromSpeaker.UpdateStatusLine

        End Sub

        Public Sub WriteLog(txt As String) Implements HomeSeerAPI.IFromSpeaker.WriteLog
            ' Writes to the HomeSeer log under the same "HSTouch Server" source that Init uses.
            Global_Vars.hsiface.WriteLog("HSTouch Server", txt)
        End Sub
    End Class

End Namespace

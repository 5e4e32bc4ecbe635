' Connects media-player plug-ins and RSS or XML feeds to the connected touch clients.
' Get_Music_Plugs scans the loaded plug-ins for the media capability bit and wraps each match in a
' clsMusicAPIHold, stored in MusicAPIs under "K<plug>_<player>". It also starts a clsMusicTimers
' poller, whose Do_Info_Check compares the player's state with the last values it saw and
' broadcasts MUSICCHANGE messages through HST_Server; GetMusicAPI maps a client's plug and player
' numbers back to that holder. GetRSSData fetches and parses a feed on first request and registers
' the table and column as a watch item; it also starts a background thread that re-reads
' registered feeds on an interval and pushes RSSDATACHANGE messages when a watched value changes.
' Messages end with Chr(2) and use "|", Chr(3), Chr(4) and Chr(5) as field separators.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.IO
Imports System.Collections.ObjectModel

Imports Scheduler.Classes
Imports Scheduler.Constants
Imports Scheduler.Enums
Imports Scheduler.Structures


Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Xml
Imports RssToolkit.Rss
Imports System.Collections.Concurrent

Namespace HSPI_HSTOUCH
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Module Module1

    Public Const IFACE_NAME As String = "HSTouch Server"


    ''' <summary>
    ''' Get_Music_Plugs fills one of these per media plug-in and stores it boxed in MusicPlugs under
    ''' "K" plus its 1-based PINum. PI holds the plug-in holder object, and GetMusicAPI tests PI for
    ''' Nothing to detect a missing entry.
    ''' </summary>
    Public Structure MusicPlug
        Dim Name As String
        Dim PI As Object
        Dim MZone As Object
        Dim PINum As Int32
    End Structure

    ''' <summary>
    ''' UpdateThermostats reads entries of this type from ThermostatDataAr and passes PluginName,
    ''' ThermostatNumber and SensorNumber on to request a refresh. Being a structure, each entry is
    ''' copied when it is unboxed out of the list.
    ''' </summary>
    Public Structure ThermostatInfo
        Dim KeyValue As String
        Dim PluginName As String
        Dim ThermostatNumber As Int32
        Dim SensorNumber As Int32
        Dim CurrentTemp As Double
        Dim HeatSet As Double
        Dim CoolSet As Double
        Dim ModeSet As Int32
        Dim FanMode As Int32
        Dim HoldMode As Int32
        Dim CurrentMode As Int32
        Dim CurrentFan As Int32
        Dim IsOperating As Boolean
    End Structure

    Public Structure ThermostatSubscriptionItem
        Dim KeyValue As String
        Dim ConnectionID As System.Net.IPEndPoint
        Dim PluginName As String
        Dim ThermostatNumber As Int32
        Dim SensorNumber As Int32
    End Structure


    <Serializable()> _
Public Structure lib_cache_entry
        Dim artist As String
        Dim album As String
        Dim track_name As String            ' unique key!!
        Dim genre As String
        Dim index As Int32
        Dim kind As String
        Dim playlist_tracks As Collection   ' a collection of lib enties
        Dim URL As String
        Dim length As String
        Dim key As String
        Dim track_number As Int32
        Dim source As Int32
    End Structure

    <Serializable()> _
    Public Enum player_control_values
        player_play = 1
        player_stop = 2
        player_pause = 3
        player_unpause = 4
        player_volume_up = 5
        player_volume_down = 6
        player_next = 7
        player_prev = 8
        player_mute = 9
        player_unmute = 10
        player_enable_visuals = 11
        player_hide_video = 12
        player_enable_fullscreen_visuals = 13
        player_disable_fullscreen_visuals = 14
        player_disable_visuals = 15
    End Enum

    <Serializable()> _
    Public Enum player_selections
        Track = 1
        Album = 2
        Artist = 3
        Album_Track = 4
        Artist_Track = 5
        Artist_Album = 6
        Artist_Album_Track = 7
        Playlist = 8
        Playlist_Track = 9
        Genre = 10
        All_Tracks = 11
        URL = 12
        Unknown_Nothing = 0
    End Enum

    <Serializable()> _
    Public Enum player_state_values
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    Public Enum MediaUncommon_player_status_change
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
        Volume = 5
    End Enum

    Friend Class MyDateObject
        Public MyDate As System.DateTime
    End Class

    <Serializable()> _
    Public Class track_desc
        Public name As String
        Public key As String
        Public artist As String
        Public album As String
        Public length As String
    End Class

    <Serializable()> _
Public Enum player_status_change
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
    End Enum


    ''' <summary>
    ''' Holds one media player's API wrapper, its plug-in name and numbers, and cached browse lists
    ''' with remembered positions. Get_Music_Plugs sets APIName and PIName to the same text, and
    ''' APINum is the player number clients send back.
    ''' </summary>
    Public Class clsMusicAPIHold
        Public APIName As String = ""
        Public API As MusicAPI = Nothing
        Public PIName As String = ""
        Public PINum As Int32
        Public APINum As Int32

        ''' <summary>
        ''' Number of playlist entries that Get_CurrentPlaylist returns on one side of the position.
        ''' Set_Jumps ignores values below 10, so the window is never set narrower than 10.
        ''' </summary>
        Private mvarIndex_Jumps As Int32 = 50
        Public WriteOnly Property Set_Jumps() As Int32
            Set(Vals As Int32)
                If Vals >= 10 Then mvarIndex_Jumps = Vals
            End Set
        End Property
        Public ReadOnly Property Jump() As Int32
            Get
                Return mvarIndex_Jumps
            End Get
        End Property

        ''' <summary>
        ''' Snapshot of the player's current playlist, replaced by Do_Info_Check whenever the
        ''' playlist length reported by the API changes. mvarIndex_CurrentPlaylist is the remembered
        ''' position used when Get_CurrentPlaylist is called without an index.
        ''' </summary>
        Private mvarList_CurrentPlaylist() As track_desc
        Private mvarIndex_CurrentPlaylist As Int32
        Public WriteOnly Property Set_Index_CurrentPlaylist() As Int32
            Set(Vals As Int32)
                ' Out-of-range positions are ignored rather than clamped, so the previous index is
                ' kept.
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_CurrentPlaylist) Then mvarIndex_CurrentPlaylist = Vals
            End Set
        End Property
        Public WriteOnly Property Set_CurrentPlaylist() As track_desc()
            Set(Vals As track_desc())
                mvarList_CurrentPlaylist = Vals
            End Set
        End Property
        ''' <summary>
        ''' Returns a window of entries either ending at or starting from index, each as name,
        ''' artist, album, length and playlist position joined by Chr(5). A negative index means the
        ''' remembered position, and an index past the end is clamped to the last entry. Example:
        ''' with 300 tracks, index 100 and the default jump of 50, Direction 1 yields entries 100 to
        ''' 150 and Direction -1 yields entries 50 to 100.
        ''' </summary>
        Public Function Get_CurrentPlaylist(ByVal Direction As Int32, Optional ByVal index As Int32 = -1) As String()
            Dim Last As Int32 = mvarList_CurrentPlaylist.Length - 1
            Dim RetArray() As String = Nothing
            ' An empty playlist returns Nothing rather than an empty array.
            If Last < 0 Then Return RetArray

            If index < 0 Then
                index = mvarIndex_CurrentPlaylist
            ElseIf index > Last Then
                index = Last
            End If

            Dim Start As Int32 = 0
            Dim tmp As Int32
            ' Backward: the window runs from Start up to index, with Start floored at 0, so near
            ' the top fewer entries come back (index 20 gives entries 0 to 20).
            If Direction < 0 Then
                Start = index - mvarIndex_Jumps
                If Start < 0 Then Start = 0
                tmp = Start

                Last = index

            Else
                ' Forward: the window runs from index up to Start, capped at the last entry, so
                ' near the end fewer entries come back.
                Start = index + mvarIndex_Jumps
                If Start > Last Then Start = Last
                tmp = index

                Last = Start

            End If

            ReDim RetArray(Math.Abs(index - Start) + 1)

            Dim i As Int32
            Dim l As Int32 = 0
            For i = tmp To Last
                Dim TD As track_desc
                Try
                    TD = mvarList_CurrentPlaylist(i)
                    ' The final field carries the playlist position i. An entry that fails to read
                    ' becomes an empty string, so the remaining slots keep their positions.
                    RetArray(l) = TD.name & Chr(5) & TD.artist & Chr(5) & TD.album & Chr(5) & TD.length & Chr(5) & i.ToString
                Catch ex As Exception
                    RetArray(l) = ""
                End Try
                l += 1
            Next
            Return RetArray
        End Function
        Public ReadOnly Property SizeOf_CurrentPlaylist() As Int32
            Get
                Return mvarList_CurrentPlaylist.Length
            End Get
        End Property

        ''' <summary>
        ''' The playlist, artist, album, track and genre lists all follow the same pattern. A whole
        ''' array is set by the Set_ property and returned as-is by Get_, and an index setter
        ''' ignores positions outside that array.
        ''' </summary>
        Private mvarList_Playlists() As String
        Private mvarIndex_Playlists As Int32
        Public WriteOnly Property Set_Index_Playlists() As Int32
            Set(Vals As Int32)
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_Playlists) Then mvarIndex_Playlists = Vals
            End Set
        End Property
        Public WriteOnly Property Set_Playlists() As String()
            Set(Vals As String())
                mvarList_Playlists = Vals
            End Set
        End Property
        Public Function Get_Playlists() As String()
            Return mvarList_Playlists
        End Function
        Public ReadOnly Property SizeOf_Playlists() As Int32
            Get
                Return mvarList_Playlists.Length
            End Get
        End Property

        Private mvarList_Artists() As String
        Private mvarIndex_Artists As Int32
        Public WriteOnly Property Set_Index_Artists() As Int32
            Set(Vals As Int32)
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_Artists) Then mvarIndex_Artists = Vals
            End Set
        End Property
        Public WriteOnly Property Set_Artists() As String()
            Set(Vals As String())
                mvarList_Artists = Vals
            End Set
        End Property
        Public Function Get_Artists() As String()
            Return mvarList_Artists
        End Function
        Public ReadOnly Property SizeOf_Artists() As Int32
            Get
                Return mvarList_Artists.Length
            End Get
        End Property

        Private mvarList_Albums() As String
        Private mvarIndex_Albums As Int32
        Public WriteOnly Property Set_Index_Albums() As Int32
            Set(Vals As Int32)
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_Albums) Then mvarIndex_Albums = Vals
            End Set
        End Property
        Public WriteOnly Property Set_Albums() As String()
            Set(Vals As String())
                mvarList_Albums = Vals
            End Set
        End Property
        Public Function Get_Albums() As String()
            Return mvarList_Albums
        End Function
        Public ReadOnly Property SizeOf_Albums() As Int32
            Get
                Return mvarList_Albums.Length
            End Get
        End Property

        Private mvarList_Tracks() As String
        Private mvarIndex_Tracks As Int32
        Public WriteOnly Property Set_Index_Tracks() As Int32
            Set(Vals As Int32)
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_Tracks) Then mvarIndex_Tracks = Vals
            End Set
        End Property
        Public WriteOnly Property Set_Tracks() As String()
            Set(Vals As String())
                mvarList_Tracks = Vals
            End Set
        End Property
        Public Function Get_Tracks() As String()
            Return mvarList_Tracks
        End Function
        Public ReadOnly Property SizeOf_Tracks() As Int32
            Get
                Return mvarList_Tracks.Length
            End Get
        End Property

        Private mvarList_Genres() As String
        Private mvarIndex_Genres As Int32
        Public WriteOnly Property Set_Index_Genre() As Int32
            Set(Vals As Int32)
                If Vals >= 0 AndAlso Vals <= UBound(mvarList_Genres) Then mvarIndex_Genres = Vals
            End Set
        End Property
        Public WriteOnly Property Set_Genre() As String()
            Set(Vals As String())
                mvarList_Genres = Vals
            End Set
        End Property
        Public Function Get_Genre() As String()
            Return mvarList_Genres
        End Function
        Public ReadOnly Property SizeOf_Genres() As Int32
            Get
                Return mvarList_Genres.Length
            End Get
        End Property

        Private mvarLibraryUpdate As Date = Date.MinValue   'When the last Library refresh occurred

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Broadcasts a MUSICCHANGE message to all clients with the plug-in name, the player number
        ''' and a change code: 1 for song, 2 for play state, 3 for playlist, 5 for volume. Library
        ''' changes send nothing. Example: PIName "Den", APINum 1 and a song change send
        ''' "MUSICCHANGE|Den|1|1" followed by Chr(2). Send failures are swallowed, so a polling pass
        ''' is not interrupted by them.
        ''' </summary>
        Public Sub SomethingChanged(ByVal ChangeType As MediaUncommon_player_status_change)

            If ChangeType = MediaUncommon_player_status_change.PlayStatusChanged Then
                Try : HST_Server.SendToClients("MUSICCHANGE" & "|" & PIName & "|" & APINum.ToString & "|" & "2" & Chr(2)) : Catch : End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.SongChanged Then
                Try : HST_Server.SendToClients("MUSICCHANGE" & "|" & PIName & "|" & APINum.ToString & "|" & "1" & Chr(2)) : Catch : End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.PlayList Then
                Try : HST_Server.SendToClients("MUSICCHANGE" & "|" & PIName & "|" & APINum.ToString & "|" & "3" & Chr(2)) : Catch : End Try
            ElseIf ChangeType = MediaUncommon_player_status_change.Volume Then
                Try : HST_Server.SendToClients("MUSICCHANGE" & "|" & PIName & "|" & APINum.ToString & "|" & "5" & Chr(2)) : Catch : End Try

            End If
        End Sub
    End Class

    ''' <summary>
    ''' Polls one clsMusicAPIHold on a one-shot 1.5 second timer. It remembers the last seen state,
    ''' track, artist, album and volume so that Do_Info_Check reports only differences.
    ''' </summary>
    Friend Class clsMusicTimers

        Public MusicAPIHold As clsMusicAPIHold
        Public WithEvents MTimer As System.Timers.Timer
        Public SupportsNotify As Boolean

        Private _CurrentState As player_state_values
        Private _CurrentArtist As String
        Private _CurrentAlbum As String
        Private _CurrentTrack As String
        Private _CurrentVolume As Int32
        Private track_index_timer As Int32
        Private last_player_position As Int32

        ''' <summary>
        ''' With a missing holder or API, MTimer is left Nothing. For that reason Get_Music_Plugs
        ''' only constructs one after the holder's API has been assigned.
        ''' </summary>
        Public Sub New(ByRef WhichMusic As clsMusicAPIHold)

            If WhichMusic Is Nothing OrElse WhichMusic.API Is Nothing Then
                Return
            Else
                MTimer = New System.Timers.Timer
                MTimer.Enabled = False
                MTimer.Interval = 1500
                ' AutoReset is off, so each tick fires once and MTimer_Elapsed restarts the timer
                ' after its check. This keeps checks from overlapping when the player is slow to
                ' answer.
                MTimer.AutoReset = False
                MusicAPIHold = WhichMusic
            End If

        End Sub

        Private Sub PlayChanged_Local(ByVal Change_Type As MediaUncommon_player_status_change)

            If MusicAPIHold Is Nothing OrElse MusicAPIHold.API Is Nothing Then Return

            MusicAPIHold.SomethingChanged(Change_Type)

        End Sub

        ''' <summary>
        ''' System.Timers.Timer raises this on a thread-pool thread, not on the thread that created
        ''' the timer.
        ''' </summary>
        Private Sub MTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MTimer.Elapsed
            MTimer.Stop()
            MTimer.Enabled = False  'spin it down

            Try
                ' Plug-ins that raise their own callbacks are not polled; the timer keeps cycling
                ' but does nothing on each tick.
                If SupportsNotify = False Then
                    Do_Info_Check()
                End If
            Catch : End Try
            MTimer.Enabled = True   'start it back up
            MTimer.Start()
        End Sub

        ''' <summary>
        ''' Reads each value from the API, treating any exception as an empty or zero value, and
        ''' compares it with the saved copy. A play-state change gets its own notification. The
        ''' remaining checks share waschanged, so a pass sends at most one of song, playlist or
        ''' volume, in that order of priority. Saved values are updated even when a notification is
        ''' suppressed, so a suppressed change is not reported on a later pass.
        ''' </summary>
        Public Sub Do_Info_Check()

            ' With no API, the saved values reset to empty and stopped, so the first pass after an
            ' API is present reports the changes.
            If MusicAPIHold Is Nothing Or MusicAPIHold.API Is Nothing Then
                'Just default to Nothing for now
                _CurrentArtist = ""
                _CurrentAlbum = ""
                _CurrentTrack = ""
                _CurrentState = player_state_values.stopped
                Return
            End If


            '5-14-2011
            'Supports the following Changes
            '    Play Song
            '    Play List
            '    Play State
            '    Volume Changes

            Dim waschanged As Boolean = False
            ' Nothing converts to 0 for an enum, and 0 is also the value used when the state read
            ' fails; 0 is not a named member of player_state_values.
            Dim NewState As player_state_values = Nothing
            Dim newArtist As String = ""
            Dim newAlbum As String = ""
            Dim newTitle As String = ""
            Dim newVolume As Int32 = 0

            Try
                NewState = CType(MusicAPIHold.API.PlayerState, player_state_values)
            Catch
                NewState = 0
            End Try
            If NewState = _CurrentState Then
                'no change
            Else
                'player state changed
                _CurrentState = NewState
                Try : PlayChanged_Local(MediaUncommon_player_status_change.PlayStatusChanged) : Catch : End Try

                'Should be return here, but keep going for song change

            End If

            Try
                newTitle = MusicAPIHold.API.CurrentTrack
            Catch
                newTitle = ""
            End Try
            If newTitle Is Nothing Then newTitle = ""
            ' A blank track title falls back to the stream title, so streams still produce song
            ' changes as their title text changes.
            If newTitle.Trim = "" Then
                Try
                    newTitle = MusicAPIHold.API.CurrentStreamTitle
                Catch
                    newTitle = ""
                End Try
            End If

            waschanged = False
            If newTitle = _CurrentTrack Then
                'no change
            Else
                'track changed
                _CurrentTrack = newTitle
                ' waschanged becomes True only if the notification did not throw.
                Try : PlayChanged_Local(MediaUncommon_player_status_change.SongChanged) : waschanged = True : Catch : End Try

                'Should be return here, but keep going for song change

            End If

            Dim t2 As track_desc() = Nothing
            Try
                t2 = MusicAPIHold.API.GetCurrentPlaylist()
            Catch
                t2 = Nothing
            End Try
            ' Both sides are upper bounds. A missing API playlist counts as -1, and reading the
            ' size of a snapshot that was never set throws and also counts as -1, so a first empty
            ' result raises no playlist change.
            Dim apiNewBound As Int32
            Try
                apiNewBound = UBound(t2)
            Catch
                apiNewBound = -1
            End Try
            Dim apiCurrentNum As Int32
            Try
                apiCurrentNum = MusicAPIHold.SizeOf_CurrentPlaylist - 1
            Catch
                apiCurrentNum = -1
            End Try

            ' A playlist change is detected only by a different length; a reordered list or a
            ' different one with the same number of tracks keeps the old snapshot. Example: a
            ' cached list of 10 tracks (bound 9) against an API list of 12 (bound 11) replaces the
            ' snapshot and sends code 3, unless a song change was already sent this pass.
            If apiNewBound = apiCurrentNum Then
                'No change
            Else
                'playlist changed, update playlist hold

                MusicAPIHold.Set_CurrentPlaylist = t2
                If waschanged = False Then
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.PlayList)
                        waschanged = True
                    Catch
                    End Try
                End If
            End If

            Try
                newArtist = MusicAPIHold.API.CurrentArtist
            Catch
                newArtist = ""
            End Try
            ' Artist and album changes are reported as song changes, so a new track with an
            ' unchanged title still notifies clients.
            If newArtist = _CurrentArtist Then
                'no change
            Else
                _CurrentArtist = newArtist
                If waschanged = False Then
                    Try : PlayChanged_Local(MediaUncommon_player_status_change.SongChanged) : waschanged = True : Catch : End Try

                End If
            End If

            Try
                newAlbum = MusicAPIHold.API.CurrentAlbum
            Catch
                newAlbum = ""
            End Try
            If newAlbum = _CurrentAlbum Then
                'no change
            Else
                _CurrentAlbum = newAlbum
                If waschanged = False Then
                    Try : PlayChanged_Local(MediaUncommon_player_status_change.SongChanged) : waschanged = True : Catch : End Try

                End If
            End If

            Try
                newVolume = MusicAPIHold.API.Volume
            Catch
                newVolume = 0
            End Try
            ' Volume is sent as code 5 only when nothing else was reported in this pass. A failed
            ' read counts as 0, so it registers as a change when the volume was non-zero.
            If newVolume = _CurrentVolume Then
                'no change
            Else
                _CurrentVolume = newVolume
                If waschanged = False Then
                    Try : PlayChanged_Local(MediaUncommon_player_status_change.Volume) : waschanged = True : Catch : End Try

                End If
            End If

        End Sub

    End Class

    Public ConnectionKeyNum As Int32 = 1

    ''' <summary>
    ''' MusicPlugs holds MusicPlug values keyed "K&lt;n&gt;", and MusicAPIs holds clsMusicAPIHold
    ''' objects keyed "K&lt;n&gt;_&lt;player&gt;"; Get_Music_Plugs rebuilds both from scratch. The
    ''' synchronized wrappers lock individual calls, not sequences such as Count followed by
    ''' GetByIndex.
    ''' </summary>
    Public MusicPlugs As SortedList = SortedList.Synchronized(New SortedList)
    Public ThermPlugs As SortedList = SortedList.Synchronized(New SortedList)

    Public MusicAPIs As SortedList = SortedList.Synchronized(New SortedList)
    Public ThermostatSubscriptions As SortedList = SortedList.Synchronized(New SortedList)

    Public DeviceChangeCheck As SortedList = SortedList.Synchronized(New SortedList)
    Public ThermostatDataAr As New ArrayList
    Private last_time As Date = Now

    Private rwl As Threading.ReaderWriterLock = New Threading.ReaderWriterLock

    ''' <summary>
    ''' Keyed the same way as MusicAPIs. Entries survive a rebuild and are replaced for the same key
    ''' rather than duplicated.
    ''' </summary>
    Public MusicTimers As SortedList = SortedList.Synchronized(New SortedList)
    ''' <summary>
    ''' Lets the missing-key warning in FixURLPath appear once, until ClearAllRSSWatches resets this
    ''' flag.
    ''' </summary>
    Private APIKeyWarningDisplayed As Boolean
    ''' <summary>
    ''' One watched column of one table in a feed, together with the last value sent to clients.
    ''' RSSWatchThreadProc compares fresh data against Value to decide whether to broadcast.
    ''' </summary>
    Private Class RSSWatchItem
        Public Table As String
        Public Item As String
        Public Value As String
    End Class
    ''' <summary>
    ''' One registered feed URL with its credentials and the parser that succeeded when GetRSSData
    ''' first read it, so the watch thread parses the feed the same way.
    ''' </summary>
    Private Class RSSItem
        Public use_toolkit As Boolean = False
        Public use_rssparser As Boolean = False
        Public url As String = ""
        Public user As String = ""
        Public pass As String = ""
        Public RSSWatchItems As SortedList = SortedList.Synchronized(New SortedList)
    End Class
    ''' <summary>
    ''' Keyed by feed URL. Each RSSItem's RSSWatchItems collection is keyed "table item", with a
    ''' single space between the two.
    ''' </summary>
    Dim RSSItems As SortedList = SortedList.Synchronized(New SortedList)
    Private RSSWatchThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Raw feed text by URL. The watch thread clears it at the start of each refresh cycle, so a
    ''' download is reused only until the next cycle.
    ''' </summary>
    Private RSSDataCache As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Set when the module starts, so the first refresh cycle runs one full interval after load
    ''' rather than immediately.
    ''' </summary>
    Dim LastGet As DateTime = DateTime.Now  'When it was last updated

    ''' <summary>
    ''' Shared by GetRSSData and the watch thread for toolkit parsing; each assigns it and reads it
    ''' straight back.
    ''' </summary>
    Private rssdoc As RssDocument

    ''' <summary>
    ''' Requests a fresh reading through HST_Server for each thermostat in ThermostatDataAr; no
    ''' results are read here.
    ''' </summary>
    Public Sub UpdateThermostats()

        For i = 0 To ThermostatDataAr.Count - 1
            Dim ST As ThermostatInfo = ThermostatDataAr(i)
            HST_Server.ThermCommand_RefreshThermostatInfo(ST.PluginName, ST.ThermostatNumber, ST.SensorNumber)
        Next

    End Sub

    ''' <summary>
    ''' Tries the per-user enumerator first and falls back to the general one if that call throws;
    ''' returns Nothing if both fail.
    ''' </summary>
    Public Function GetDeviceEnumerator(user As String) As clsDeviceEnumeration
        Try
            Return CType(hsiface.GetDeviceEnumeratorUser(user), clsDeviceEnumeration)
        Catch ex As Exception
            Try
                Return CType(hsiface.GetDeviceEnumerator(), clsDeviceEnumeration)
            Catch exi As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Writes only when gDebugHSTouch is set. The timestamp uses a 12-hour clock with
    ''' ten-thousandths of a second, so 14:05 shows as 02:05.
    ''' </summary>
    Friend Sub WriteDebug(ByVal txt As String)

        If String.IsNullOrEmpty(txt) Then txt = ""

        Dim txtOut As String = Format(Now, "hh:mm:ss:ffff") & " ~ " & txt & vbCrLf

        Try
            If gDebugHSTouch = True Then
                WriteMon("HSTouch Server Debug", txtOut, "", 0, "HomeSeer", 0, True)

            End If
        Catch ex As Exception
            'just in case write mon fails for some reason..
        End Try
    End Sub
    ''' <summary>
    ''' Returns -1 for Nothing, blank or non-numeric text, so a caller cannot tell that apart from
    ''' an actual "-1". Fractional input is rounded by the implicit Double to Int32 conversion,
    ''' which uses banker's rounding: "12.7" gives 13 and "12.5" gives 12.
    ''' </summary>
    Friend Function GetStringNumber(ByVal sIn As String) As Int32
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If IsNumeric(sIn) = False Then Return -1

        Dim NumOut As Int32 = -1

        Try
            NumOut = Val(sIn.Trim)
        Catch ex As Exception
            NumOut = -1
        End Try

        Return NumOut


    End Function
    ''' <summary>
    ''' Same rules as GetStringNumber but without rounding, so "2.5" gives 2.5 and invalid input
    ''' gives -1.
    ''' </summary>
    Friend Function GetStringDouble(ByVal sIn As String) As Double
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If IsNumeric(sIn) = False Then Return -1

        Dim NumOut As Double = -1

        Try
            NumOut = Val(sIn.Trim)
        Catch ex As Exception
            NumOut = -1
        End Try

        Return NumOut

    End Function

    ''' <summary>
    ''' Lists script file names, without folders, found directly in the scripts folder under the
    ''' executable path, and joins them with Chr(3). Returns an empty string when the folder cannot
    ''' be read, holds no matching files, or any other error occurs.
    ''' </summary>
    Friend Function GetScripts() As String
        Dim dirList As ReadOnlyCollection(Of String) = Nothing

        Dim Patterns() As String = {"*.vb", "*.vbs", "*.txt", "*.js", "*.cs"}

        Console.WriteLine("GetScripts")
        Try
            Try
                ' A folder that cannot be read leaves dirList Nothing, and the code falls through
                ' to the empty result.
                dirList = My.Computer.FileSystem.GetFiles(FixPath(gExePath & "\scripts\"), FileIO.SearchOption.SearchTopLevelOnly, Patterns)
            Catch ex As Exception
            End Try

            Dim RetList As New List(Of String)
            If dirList IsNot Nothing AndAlso dirList.Count > 0 Then
                For Each sFile As String In dirList
                    If sFile Is Nothing OrElse sFile.Trim = "" Then Continue For
                    Try
                        sFile = Path.GetFileName(sFile)
                        RetList.Add(sFile)
                    Catch ex As Exception

                    End Try

                Next
            End If

            If RetList.Count = 0 Then Return ""

            Return Join(RetList.ToArray, Chr(3))

        Catch ex As Exception
            Console.WriteLine("Error getting HS scripts: " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the plug and API tables. It clears both, walks every loaded plug-in, keeps those
    ''' whose capability flags include &amp;H20, and numbers them 1, 2, 3 in discovery order.
    ''' Clients address players by these numbers, so the numbers depend on plug-in order and can
    ''' shift between rebuilds.
    ''' </summary>
    Friend Sub Get_Music_Plugs()

        If MusicPlugs Is Nothing Then MusicPlugs = New SortedList
        If MusicAPIs Is Nothing Then MusicAPIs = New SortedList

        ' Because both tables are cleared first, lookups made while the rebuild runs can find them
        ' empty or partly filled.
        MusicAPIs.Clear()
        MusicPlugs.Clear()

        Dim music_index As Int32 = 0

        Try
            Dim TotalIP As Int32

            Dim tmpString As String = ""    'Plugin label for debug messages
            For P = 0 To gHSPI.IOobjs.Count - 1

                Dim HomeSeerAPI_Plugin As AbstractPluginHolder = Nothing

                Try
                    HomeSeerAPI_Plugin = gHSPI.IOobjs.Values.Item(P)
                Catch ex As Exception
                    Continue For
                End Try

                If HomeSeerAPI_Plugin Is Nothing Then Continue For
                Try
                    ' A plug-in whose capability query throws is logged and treated as having no
                    ' capabilities.
                    TotalIP = HomeSeerAPI_Plugin.LoadCapabilities()
                Catch ex As Exception
                    TotalIP = 0
                    hsiface.WriteLog("HSTouch ServerWarning", "HSTouch had an Error retrieving the capabilities for a media plugin with Error =  " & ex.Message)
                End Try

                ' Bit &H20 of the capability flags selects media plug-ins; other bits are not
                ' examined here.
                If (TotalIP And &H20) = &H20 Then
                    'do media interfaces

                    'Got a Media API
                    music_index += 1

                    Dim MP As MusicPlug = Nothing
                    Try
                        tmpString = HomeSeerAPI_Plugin.PluginName
                        ' The name becomes "Plugin:Instance" for named instances. The same text is
                        ' used as APIName and PIName, which GetMusicAPIFromPlug matches ignoring
                        ' case.
                        If HomeSeerAPI_Plugin.InstanceName <> "" Then tmpString &= ":" & HomeSeerAPI_Plugin.InstanceName
                    Catch ex As Exception
                        tmpString = ""
                    End Try

                    hsiface.WriteLog(IFACE_NAME, "Found music plugin: " & tmpString)

                    MP.Name = tmpString
                    MP.PINum = music_index
                    MP.PI = HomeSeerAPI_Plugin
                    ' music_index is counted before the name lookup, so a plug-in whose name read
                    ' fails still takes a number and is added with an empty name.
                    MusicPlugs.Add("K" & music_index.ToString, MP)

                    Dim API As MusicAPI = Nothing

                    Dim ZoneCount As Int32 = 0

                    Try
                        ' One player per plug-in. The loop below is written for several zones but
                        ' runs once, with i = 1.
                        ZoneCount = 1
                    Catch
                        ZoneCount = 0
                    End Try
                    If ZoneCount > 0 Then
                        For i = 1 To ZoneCount

                            Dim MMAPI As New clsMusicAPIHold
                            Try
                                If MP.Name.Contains(":") Then
                                    Dim InstanceID As String = MP.Name.Split(":"c)(0)
                                    Dim AdminID As String = MP.Name.Split(":"c)(1)

                                End If
                                API = New MusicAPI(CType(HomeSeerAPI_Plugin.GetInterface(), HomeSeerAPI.IMediaAPI_HS))
                            Catch ex As Exception
                                API = Nothing
                            End Try
                            ' A plug-in whose interface cannot be wrapped keeps its MusicPlugs
                            ' entry but gets no MusicAPIs entry, so GetMusicAPI answers with an
                            ' error for it.
                            If API Is Nothing Then Continue For

                            Try
                                MMAPI.API = API
                            Catch ex As Exception
                                hsiface.WriteLog("HSTouch Server Error", "Exception loading music plug-in: " & ex.Message)
                                Continue For
                            End Try

                            Dim Instance As String = "K" & music_index.ToString & "_" & i.ToString

                            MMAPI.APINum = i
                            MMAPI.APIName = tmpString
                            MMAPI.PINum = music_index
                            MMAPI.PIName = tmpString
                            MusicAPIs.Add(Instance, MMAPI)

                            WriteDebug("Adding music API: " & Instance)

                            Try
                                'create timer
                                If MusicTimers.ContainsKey(Instance) Then
                                    'already there
                                    Dim MTimer As New clsMusicTimers(MMAPI)
                                    Try : CType(MusicTimers(Instance), clsMusicTimers).MTimer.Stop() : Catch : End Try
                                    Try : MusicTimers.Remove(Instance) : Catch : End Try
                                    Try : MusicTimers.Add(Instance, MTimer) : Catch : End Try

                                    MTimer.MTimer.Interval = 1500
                                    MTimer.MTimer.Enabled = True
                                    MTimer.MTimer.Start()

                                Else
                                    ' Plug-ins that report raising callbacks get a timer that
                                    ' ticks without polling.
                                    Dim Support As Boolean = False
                                    Try
                                        Support = HomeSeerAPI_Plugin.RaisesGenericCallbacks()
                                    Catch
                                        Support = False
                                    End Try

                                    Dim newMTimer As New clsMusicTimers(MMAPI)  'Create a new timer with reference to the API
                                    newMTimer.SupportsNotify = Support
                                    Try : MusicTimers.Add(Instance, newMTimer) : Catch : End Try

                                    newMTimer.MTimer.Interval = 1500
                                    newMTimer.MTimer.Enabled = True
                                    newMTimer.MTimer.Start()
                                End If
                            Catch
                            End Try

                        Next        'music api loop
                    End If

                End If

            Next        'instance P
        Catch ex As Exception
            hsiface.WriteLog("HSTouch Server Warning", "Could not enumerate Music API instances: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Linear search for the holder whose player number matches and whose name matches ignoring
    ''' case and surrounding spaces; returns Nothing when none matches.
    ''' </summary>
    Friend Function GetMusicAPIFromPlug(ByVal APINum As Int32, ByVal APIName As String) As clsMusicAPIHold

        Dim MMAPI As clsMusicAPIHold = Nothing

        For i = 0 To MusicAPIs.Count - 1
            MMAPI = CType(MusicAPIs.GetByIndex(i), clsMusicAPIHold)
            If MMAPI IsNot Nothing Then
                If MMAPI.APINum = APINum And MMAPI.APIName.Trim.ToLower = APIName.Trim.ToLower Then
                    Return MMAPI
                End If
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Resolves parts(0) as the plug number and parts(1) as the player number into MMAPI, building
    ''' the tables on first use. On a bad number or a missing entry it replies to the client with
    ''' ID|-999|ERROR and leaves MMAPI Nothing, so callers check MMAPI rather than a return value.
    ''' </summary>
    Friend Sub GetMusicAPI(ByRef parts() As String, ByRef sender As ClientConnection, ByVal ID As Int32, ByRef MMAPI As clsMusicAPIHold)

        MMAPI = Nothing

        If parts Is Nothing Then Return
        If parts.Length < 2 Then Return

        ' An empty API table triggers discovery, so a request that arrives before any scan still
        ' gets served.
        If MusicAPIs.Count = 0 Then Get_Music_Plugs()

        Try
            Dim plug_num As Int32 = GetStringNumber(parts(0))
            If plug_num < 0 Then
                sender.SendData(ID & "|" & "-999" & "|" & "ERROR" & Chr(2))
                hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Plug ID: " & plug_num.ToString)
                Return
            End If


            Dim MP As MusicPlug
            MP.PI = Nothing

            Try
                ' A missing key yields Nothing, which unboxes as an empty MusicPlug whose PI is
                ' Nothing; that is the test used below.
                MP = CType(MusicPlugs.Item("K" & plug_num.ToString), MusicPlug)
            Catch ex As Exception
                MP = Nothing
            End Try

            ' Unknown plug numbers fall back to the first holder in key order instead of failing.
            ' Keys compare as strings, so "K10_1" sorts before "K2_1".
            If MP.PI Is Nothing Then
                If MusicAPIs.Count > 0 Then
                    'Checking for ID = 0 in case a null string passed. This lets HSTouch just grab
                    '    whatever MusicPlug/MusicAPI is first
                    MMAPI = CType(MusicAPIs.GetByIndex(0), clsMusicAPIHold)
                    Return
                Else
                    sender.SendData(ID & "|" & "-999" & "|" & "ERROR" & Chr(2))
                    hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Plug ID " & plug_num.ToString & ", which did not match a Plug-In instance.")
                    Return
                End If
            End If

            Dim api_num As Int32 = GetStringNumber(parts(1))

            ' Player numbers start at 1, matching the zone loop in Get_Music_Plugs.
            If api_num < 1 Then
                sender.SendData(ID & "|" & "-999" & "|" & "ERROR" & Chr(2))
                hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Player ID: " & api_num.ToString)
                Return
            End If

            MMAPI = Nothing

            Try
                MMAPI = CType(MusicAPIs.Item("K" & plug_num.ToString & "_" & api_num.ToString), clsMusicAPIHold)
            Catch ex As Exception
                MMAPI = Nothing
            End Try

            If MMAPI Is Nothing OrElse MMAPI.API Is Nothing Then
                sender.SendData(ID & "|" & "-999" & "|" & "ERROR" & Chr(2))
                hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Player ID " & plug_num.ToString & ", which did not match a MusicAPI instance.")
                Return
            End If
        Catch ex As Exception
            hsiface.WriteLog("HSTouch Server Error", "Exception in GetMusicAPI:" & ex.Message)
            MMAPI = Nothing
        End Try


    End Sub

    <Serializable()> _
    Public Class LastMusic
        Public Album As String = ""
        Public Artist As String = ""
        Public Track As String = ""
        Public Genre As String = ""
        Public Playlist As String = ""
        Public iMode As Int32
        Public WasPlaying As Boolean = False
    End Class

    ''' <summary>
    ''' Sorts by using each string as a SortedList key, which also drops duplicates because the
    ''' second Add throws and is ignored. Arrays of fewer than three elements come back untouched,
    ''' unsorted and with any duplicates. Example: {"b","a","b"} becomes {"a","b"}. Because ar is
    ''' passed ByRef, the caller's array is replaced too.
    ''' </summary>
    Public Function SortArray(ByRef ar() As String) As String()

        Dim sl As New SortedList
        If ar Is Nothing Then Return Nothing

        Dim e As Int32

        Try
            If UBound(ar) < 2 Then Return ar

            For e = 0 To UBound(ar)
                Try
                    sl.Add(ar(e), ar(e))
                Catch ex As Exception
                End Try
            Next


            ReDim ar(sl.Count - 1)

            For e = 0 To sl.Count - 1
                ar(e) = CType(sl.GetByIndex(e), String)

            Next

        Catch ex As Exception

        End Try

        Return ar
    End Function

    ''' <summary>
    ''' Forgets all registered feeds and their watch items, so later GetRSSData calls register them
    ''' again. The download cache and the watch thread are left as they are.
    ''' </summary>
    Public Sub ClearAllRSSWatches()
        If RSSItems Is Nothing = False Then
            Try
                RSSItems.Clear()
            Catch ex As Exception
            End Try
        End If

        APIKeyWarningDisplayed = False
    End Sub

    Private Function MapRSSFilePath(ByVal url As String) As String
        Dim baseDir As String = Path.GetFullPath(FixPath(gExePath) & "/")
        Dim basePrefix As String = baseDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(FixPath(gExePath) & "/" & url.Replace("file://", ""))
        If Not fullPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("File is outside the application folder: " & url)
        End If
        Return fullPath
    End Function

    Private Function FixURLPath(ByVal url As String) As String
        If url IsNot Nothing AndAlso url.StartsWith("file://") Then
            Return MapRSSFilePath(url)
        End If

        Try

            'First check the weather key. If it's not there, show a warning (once)
            Dim apikey = GetSettingWithFile("", "Settings", "weatherapikey", "", "hspi_HSTouch.ini")
            If apikey = "" And (url.Contains("a-weatherbug-app-id") Or url.Contains("A-WEATHERBUG-APP-ID")) And Not APIKeyWarningDisplayed Then
                WriteMon(IFACE_NAME, "Weatherbug access requires an API key, please enter your key in the HSTouch plugin settings. Get a free key from weatherbug.com.", "", 0, "HomeSeer", 0, True)
                APIKeyWarningDisplayed = True
            End If

            'Replace weatherbug's built-in api key with the one from the settings file
            url = url.Replace("a-weatherbug-app-id", "[WEATHERAPIKEY]")
            url = url.Replace("A-WEATHERBUG-APP-ID", "[WEATHERAPIKEY]")
            url = url.Replace("[WEATHERAPIKEY]", apikey)

            Return url
        Catch ex As Exception

        End Try

        Return url
    End Function

    ''' <summary>
    ''' Runs forever on its own thread, waking every 10 seconds. Once RSSPeriod minutes have passed
    ''' since LastGet, it re-reads every registered feed, parses each the way GetRSSData did, and
    ''' broadcasts each watch item whose value changed. No feed is fetched while no clients are
    ''' connected; such feeds wait until the next cycle.
    ''' </summary>
    Private Sub RSSWatchThreadProc()
        Dim RSSDataSet As DataSet

        Dim RSSPeriod As Int32 = 9
        Dim sRSSData As String = ""

        ' Interval in minutes from the settings file, default 30, read once when the thread
        ' starts. Non-numeric text gives 0, which refreshes on every 10-second wake.
        RSSPeriod = Val(Trim(GetSettingWithFile("", "Settings", "RSSUpdateInterval", "30", "hspi_HSTouch.ini")))

        hsiface.WriteLog(IFACE_NAME, "RSS watch thread started. Update interval is " & RSSPeriod.ToString & " Minute(s).")

        While 1

            If DateDiff(DateInterval.Minute, LastGet, Now) >= RSSPeriod Then

                LastGet = Now()         'Reset the last time to now

                ' Clearing the cache makes this cycle download fresh text, which GetRSSData can
                ' then reuse until the next cycle.
                RSSDataCache.Clear()

                If RSSItems.Count > 0 Then
                    For i As Integer = 0 To RSSItems.Count - 1
                        Dim Item As RSSItem
                        Try
                            Item = CType(RSSItems.GetByIndex(i), RSSItem)
                        Catch
                            Continue For
                        End Try

                        If Not RSSDataCache.ContainsKey(Item.url) Then
                            Try

                                If HST_Server.ClientTable.Count = 0 Then
                                    Continue For
                                End If

                                WriteDebug("RSS WATCH: Getting new data from URL: " & Item.url)

                                If Item.url.StartsWith("file://") Then
                                    sRSSData = File.ReadAllText(FixURLPath(Item.url))
                                Else
                                    Dim wc As New System.Net.WebClient
                                    wc.Credentials = New System.Net.NetworkCredential(Item.user, Item.pass)
                                    Try
                                        sRSSData = wc.DownloadString(FixURLPath(Item.url))
                                    Catch ex As Exception
                                        WriteDebug("RSS URL not responding: " & Item.url)
                                        ' A failed download skips the feed for this cycle and
                                        ' keeps the previous watch values.
                                        Continue For
                                    End Try
                                    wc.Dispose()
                                End If

                                ' Text starting with <nodata> is not cached, but it is still
                                ' parsed below in this pass.
                                If Not sRSSData.StartsWith("<nodata>") Then
                                    RSSDataCache.TryAdd(Item.url, sRSSData)
                                End If
                            Catch ex As Exception

                            End Try
                        Else
                            sRSSData = RSSDataCache(Item.url)
                        End If

                        Try
                            Dim nrdr As New XmlTextReader(New StringReader(sRSSData))
                            nrdr.XmlResolver = Nothing
                            ' The parser choice was recorded by GetRSSData when the feed was first
                            ' read.
                            If Item.use_toolkit = True Then
                                'Use the RSSToolkit way for larger data files
                                rssdoc = RssDocument.Load(nrdr)
                                RSSDataSet = rssdoc.ToDataSet
                                nrdr = Nothing
                            ElseIf Item.use_rssparser Then
                                Dim parser As New clsRSSParser
                                RSSDataSet = parser.ProcessData(sRSSData)
                            Else
                                If RSSDataSet Is Nothing Then RSSDataSet = New DataSet
                                RSSDataSet.Clear()
                                RSSDataSet.ReadXml(nrdr)
                            End If


                            If Item.RSSWatchItems.Count > 0 Then
                                For itemnum As Integer = 0 To Item.RSSWatchItems.Count - 1
                                    Dim WatchItem As RSSWatchItem = CType(Item.RSSWatchItems.GetByIndex(itemnum), RSSWatchItem)
                                    Dim newstring As String = FindRSSItem(RSSDataSet, WatchItem.Table, WatchItem.Item)
                                    ' Only changed values are broadcast, so clients get one
                                    ' message per changed column and none on a quiet cycle.
                                    If newstring <> WatchItem.Value Then
                                        Dim newitem As String = WatchItem.Item
                                        ' When the global scale is not Fahrenheit, GetRSSData
                                        ' registered the Celsius column, so the broadcast uses the
                                        ' Fahrenheit name the client originally asked for.
                                        ' Example: a client asking for temp_F is watched on
                                        ' temp_C, and its updates arrive labelled temp_F.
                                        If (Item.url.Contains("worldweatheronline.com") Or Item.url.Contains("weather.example")) _
                                            AndAlso Not CBool(GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")) Then
                                            Select Case newitem
                                                'We need to convert the item name. F to C, V.V.
                                                Case "temp_C" : newitem = "temp_F"
                                                Case "tempMaxC" : newitem = "tempMaxF"
                                                Case "tempMinC" : newitem = "tempMinF"
                                                Case Else : 'leave it
                                            End Select
                                        End If
                                        WriteDebug("RSS WATCH: Item changed, OLD: " & WatchItem.Value & " New: " & newstring)

                                        ' Message layout is RSSDATACHANGE|, then the url, table,
                                        ' item name and decoded value, each followed by Chr(3),
                                        ' then Chr(2). The stored Value stays undecoded, so the
                                        ' next comparison uses the raw text.
                                        Dim sHeader As String = "RSSDATACHANGE" & "|"
                                        sHeader &= Item.url & Chr(3)
                                        sHeader &= WatchItem.Table & Chr(3)
                                        sHeader &= newitem & Chr(3)
                                        sHeader &= System.Net.WebUtility.HtmlDecode(newstring) & Chr(3)

                                        HST_Server.SendToClients(sHeader & Chr(2))
                                        WatchItem.Value = newstring
                                    End If

                                Next
                            End If
                            nrdr = Nothing

                            If RSSDataSet IsNot Nothing Then
                                RSSDataSet.Dispose()
                                RSSDataSet = Nothing
                            End If

                            WriteDebug("RSS WATCH: Done getting new data...")
                        Catch ex As Exception
                            hsiface.WriteLog(IFACE_NAME, "Warning, could not update RSS data for URL: " & Item.url & " More info: " & ex.Message)
                        End Try

                    Next

                End If
            End If
            Threading.Thread.Sleep(10000)
        End While
    End Sub

    ''' <summary>
    ''' Returns the value of one column in one table of a feed, HTML-decoded, joined by Chr(4) when
    ''' several rows have it, or an empty string on any failure. The first request for a table and
    ''' column downloads and parses the feed and registers it for watching. Later requests return
    ''' the stored value, which the watch thread keeps current.
    ''' </summary>
    Friend Function GetRSSData(ByVal url As String, ByVal table As String, ByVal item As String, ByVal user As String, ByVal pass As String) As String
        Dim retval As String
        Try
            ' The watch thread starts on the first call, so feeds refresh only after something has
            ' asked for one.
            If RSSWatchThread Is Nothing Then
                RSSWatchThread = New Threading.Thread(AddressOf RSSWatchThreadProc)
                RSSWatchThread.Start()
            End If

            ' When the global scale setting is not Fahrenheit, Fahrenheit column names are swapped
            ' for Celsius ones, so the stored watch item uses the Celsius name.
            If (url.Contains("worldweatheronline.com") Or url.Contains("weather.example")) AndAlso Not CBool(GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")) Then
                Select Case item
                    'We need to convert the item name. F to C, V.V.
                    Case "temp_F" : item = "temp_C"
                    Case "tempMaxF" : item = "tempMaxC"
                    Case "tempMinF" : item = "tempMinC"
                    Case Else : 'leave it
                End Select
            End If

            Dim sRSSData As String = ""
            Dim RSSDataSet As DataSet = Nothing
            Dim newstring As String = ""

            Dim RSSItem As RSSItem = Nothing

            Dim use_toolkit As Boolean = False
            Dim use_rssparser As Boolean = False

            ' A feed registered under the newer weather path is also found when the client still
            ' sends the older path.
            If RSSItems.Contains(url) Then
                Try
                    RSSItem = CType(RSSItems.Item(url), RSSItem)
                    WriteDebug("Found saved RSS DB entry for URL: " & url)
                Catch
                    'Not found
                End Try
            ElseIf RSSItems.Contains(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")) Then
                Try
                    RSSItem = CType(RSSItems.Item(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")), RSSItem)
                    WriteDebug("Found saved RSS DB entry for URL: " & url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                Catch
                    'Not found
                End Try
            End If

            ' The key is "table item" with a single space, matching how watch items are added
            ' below.
            If RSSItem IsNot Nothing AndAlso RSSItem.RSSWatchItems.Contains(table & " " & item) Then
                Return System.Net.WebUtility.HtmlDecode(CType(RSSItem.RSSWatchItems.Item(table & " " & item), RSSWatchItem).Value)
            Else
                If RSSDataCache.ContainsKey(url) Then
                    sRSSData = RSSDataCache(url)
                Else
                    Try

                        If url.StartsWith("file://") Then
                            sRSSData = File.ReadAllText(FixURLPath(url))
                            WriteDebug("Adding new RSS DB entry for FILE: " & url)
                        Else
                            Dim wc As New System.Net.WebClient
                            wc.Credentials = New System.Net.NetworkCredential(user, pass)
                            Try
                                sRSSData = wc.DownloadString(FixURLPath(url))
                                ' An older weather feed URL that answers with an error is retried
                                ' on the newer path. If that works, url is rewritten so the cache
                                ' and registration use the new path, which the lookup above then
                                ' matches on later calls.
                                If url.ToLower.Contains("free.worldweatheronline.com") AndAlso sRSSData.Contains("<error>") Then
                                    'Error retrieving data. Try the new API
                                    sRSSData = wc.DownloadString(FixURLPath(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")))
                                    If Not sRSSData.Contains("<error>") Then
                                        'Remember to use the new API from here forward
                                        url = url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")
                                    End If
                                End If
                                WriteDebug("Adding new RSS DB entry for URL: " & url)
                            Catch ex As Exception
                                WriteDebug("RSS URL not responding: " & url)
                                ' A download failure returns empty without registering anything,
                                ' so the next call tries again.
                                Return ""
                            End Try

                        End If

                        If Not sRSSData.StartsWith("<nodata>") Then
                            RSSDataCache.TryAdd(url, sRSSData)
                        End If
                    Catch ex As Exception

                    End Try
                End If

                ' Parsing falls back in order: DataSet.ReadXml, then RssDocument, then
                ' clsRSSParser on the raw text. The method that succeeds is recorded on a new
                ' RSSItem.
                Try

                    Dim nrdr As New XmlTextReader(New StringReader(sRSSData))
                    ' With no resolver, external DTDs and entities are not fetched while reading.
                    nrdr.XmlResolver = Nothing
                    RSSDataSet = New DataSet
                    Try
                        RSSDataSet.ReadXml(nrdr)
                    Catch ex As Exception
                        'Bad XML. Try to fix it with rss parser
                        Try
                            Try
                                RSSDataSet.Dispose()
                                RSSDataSet = Nothing
                            Catch exd As Exception
                            End Try
                            'Use the RSSToolkit way for larger data files
                            rssdoc = RssDocument.Load(nrdr)
                            RSSDataSet = rssdoc.ToDataSet
                            use_toolkit = True
                        Catch ex2 As Exception
                            Dim parser As New clsRSSParser
                            Try
                                Try
                                    RSSDataSet.Dispose()
                                    RSSDataSet = Nothing
                                Catch exd As Exception
                                End Try
                                RSSDataSet = parser.ProcessData(sRSSData)
                                If RSSDataSet Is Nothing Then Return ""
                                use_rssparser = True
                            Catch ex3 As Exception
                                WriteDebug("Error getting RSS data(4): " & ex3.Message & " URL: " & url)
                                Return ""
                            End Try
                        End Try
                    End Try
                Catch ex As Exception
                    WriteDebug("Error getting RSS data(3): " & ex.Message & " URL: " & url)
                    Return ""
                End Try

                If RSSDataSet IsNot Nothing Then
                    newstring = FindRSSItem(RSSDataSet, table, item)
                    ' Registration happens only after a successful parse. An existing RSSItem
                    ' keeps the parser chosen the first time, even if this read needed a different
                    ' one.
                    If RSSItem Is Nothing Then
                        RSSItem = New RSSItem
                        RSSItem.use_toolkit = use_toolkit
                        RSSItem.use_rssparser = use_rssparser
                        RSSItem.url = url
                        RSSItem.user = user
                        RSSItem.pass = pass
                        RSSItems.Add(url, RSSItem)
                    End If

                    Dim WatchItem As RSSWatchItem = New RSSWatchItem
                    WatchItem.Table = table
                    WatchItem.Item = item
                    WatchItem.Value = newstring

                    ' A second watch for the same table and column would throw here and return
                    ' empty, but the lookup above returns early in that case.
                    RSSItem.RSSWatchItems.Add(table & " " & item, WatchItem)
                End If

            End If
            WriteDebug("Done adding new RSS DB entry")
            Console.WriteLine("RSS ITEM: " & newstring)
            newstring = System.Net.WebUtility.HtmlDecode(newstring)
            Console.WriteLine("RSS ITEM after decode: " & newstring)
            Return newstring
        Catch ex As Exception
            WriteDebug("Error getting RSS data(1): " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Scans tables in order for the named table, ignoring case. In the first such table that has a
    ''' column whose caption is item, it collects that column from every row, joined by Chr(4).
    ''' Example: an item table with three rows and a title column gives "A"+Chr(4)+"B"+Chr(4)+"C". A
    ''' matching table without the column, or without rows, is passed over and the search continues;
    ''' no match gives an empty string.
    ''' </summary>
    Private Function FindRSSItem(ByVal ds As System.Data.DataSet, ByVal table As String, ByVal item As String) As String
        Dim tmpstring As String = ""
        Dim foundtable As Boolean
        Try

            For i As Integer = 0 To ds.Tables.Count - 1
                'Get the table names
                Dim ThisTableName As String = ds.Tables.Item(i).TableName

                If ThisTableName.ToLower = table.ToLower Then
                    Dim rows As DataRowCollection = ds.Tables(i).Rows
                    Dim cols As DataColumnCollection = ds.Tables(i).Columns
                    For j As Integer = 0 To rows.Count - 1
                        Dim row As DataRow = rows(j)
                        For k As Integer = 0 To row.ItemArray.Length - 1
                            ' Row cells are matched by position against the table's columns, so k
                            ' indexes both the row and the column collection.
                            If cols.Item(k).Caption.ToLower = item.ToLower Then
                                foundtable = True
                                If tmpstring = "" Then
                                    tmpstring = row(k).ToString
                                Else
                                    tmpstring &= Chr(4) & row(k).ToString
                                End If
                            End If
                        Next
                    Next
                    If foundtable Then Return tmpstring
                End If
            Next

            Return ""
        Catch ex As Exception
            hsiface.WriteLog(IFACE_NAME, "Error getting RSS data(2): " & ex.Message)
        End Try
        Return ""
    End Function

End Module
End Namespace

Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The kind of a library entry.
    ''' </summary>
    <Serializable()>
    Public Enum eLib_Media_Type
        Music
    End Enum

    ''' <summary>
    ''' The kinds of data in a query term (Query_Data.DataType) and asked for in an answer
    ''' (Query_Object.ResponseData).
    ''' </summary>
    <Serializable()>
    Public Enum eQRDataType
        Track
        Album
        Artist
        Genre
        Playlist
    End Enum

    ''' <summary>
    ''' AdjustVolume: Up/Down move the volume by Amount, Exact sets it to Amount. Exact is 2, the
    ''' default direction of AdjustVolume.
    ''' </summary>
    <Serializable()>
    Public Enum eVolumeDirection
        Up = 0
        Down = 1
        Exact = 2
    End Enum

    <Serializable()>
    Public Enum mute_modes
        NonMuted = 0
        Muted = 1
    End Enum

    ''' <summary>
    ''' Shuffled is 1: the touch server's shuffle toggle turns shuffle off when Shuffled reads 1.
    ''' </summary>
    <Serializable()>
    Public Enum shuffle_modes
        NotShuffled = 0
        Shuffled = 1
    End Enum

    ''' <summary>
    ''' Touch clients send the repeat mode as a number (HSTServer: API.Repeat = ExtraInt).
    ''' </summary>
    <Serializable()>
    Public Enum repeat_modes
        NotRepeating = 0
        Repeating = 1
    End Enum

    ''' <summary>
    ''' The player states. The values are the ones of the touch server's own copy of this list
    ''' (HSPI_HSTOUCH Module1.player_state_values), which it converts to from the player state.
    ''' </summary>
    <Serializable()>
    Public Enum player_state_values
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    ''' <summary>
    ''' Identifies one library entry: by its numeric key (iKey) or its string key (sKey, used when
    ''' not empty), with the entry's title.
    ''' </summary>
    <Serializable()>
    Public Structure Lib_Entry_Key
        Public iKey As Integer
        Public sKey As String
        Public Title As String
    End Structure

    ''' <summary>
    ''' One entry of a media library.
    ''' </summary>
    <Serializable()>
    Public Structure Lib_Entry
        Public Key As Lib_Entry_Key
        Public Title As String
        Public Album As String
        Public Artist As String
        Public LengthSeconds As Integer
        Public Cover_path As String
    End Structure

    ''' <summary>
    ''' A library kind of a player (the Lib_Type numbers passed to the Lib* calls).
    ''' </summary>
    <Serializable()>
    Public Class Lib_Type
    End Class

    <Serializable()>
    Public Structure Playlist_Entry
        Public Playlist_Key As Integer
        Public Playlist_Name As String
    End Structure

    ''' <summary>
    ''' What to play or add: genre, artist, album, title and/or playlist name, in one kind of media.
    ''' </summary>
    <Serializable()>
    Public Structure Play_Match_Info
        Public L1_Genre As String
        Public L2_Artist As String
        Public L3_Album As String
        Public L4_Title As String
        Public Playlist As String
        Public Lib_Media_Type As eLib_Media_Type
    End Structure

    ''' <summary>
    ''' One term of a query: the values (Data) of one kind (DataType).
    ''' </summary>
    <Serializable()>
    Public Structure Query_Data
        Public Data As String()
        Public DataType As eQRDataType
    End Structure

    ''' <summary>
    ''' A library query: the terms (QueryData) and the kinds of items asked for (ResponseData).
    ''' </summary>
    <Serializable()>
    Public Structure Query_Object
        Public QueryData As Query_Data()
        Public ResponseData As eQRDataType()
    End Structure

    ''' <summary>
    ''' One item of a query answer: its title and numeric key.
    ''' </summary>
    <Serializable()>
    Public Structure Response_Data
        Public Title As String
        Public Key As Integer
    End Structure

    <Serializable()>
    Public Structure Response_Object
        Public Data As Response_Data()
    End Structure

    ''' <summary>
    ''' The media members of a player plug-in that plays by match.
    ''' </summary>
    Public Interface IMediaAPI_2
        Sub PlayMatch(ByVal MatchInfo As Play_Match_Info)
    End Interface

    ''' <summary>
    ''' The media members of a player plug-in that the core's media service reaches by casting the
    ''' plug-in to this interface (player control, state and library queries).
    ''' </summary>
    Public Interface IMediaAPI_3
        Inherits IMediaAPI_2

        Sub AdjustVolume(ByVal Amount As Integer, Optional Direction As eVolumeDirection = eVolumeDirection.Exact)
        Function GetMatch(ByVal QData As Query_Object) As Response_Object
        Sub Halt()
        Sub Mute(ByVal Mode As mute_modes)
        ReadOnly Property Muted As mute_modes
        Sub Pause()
        ReadOnly Property PlayerPosition As Integer
        Function Playlist_Add_Matched_Tracks(ByVal Playlist As Playlist_Entry, ByVal MatchInfo As Play_Match_Info) As Boolean
        Sub Repeat(ByVal Mode As repeat_modes)
        ReadOnly Property Repeating As repeat_modes
        Sub SelectTrack(ByVal TrackKey As Integer, Optional PlaylistKey As Integer = -1)
        Sub Shuffle(ByVal Mode As shuffle_modes)
        ReadOnly Property Shuffled As shuffle_modes
        Sub SkipToTrack(ByVal TrackName As String)
        Sub SkipTracks(ByVal SkipValue As Integer)
        ReadOnly Property State As player_state_values
        ReadOnly Property Volume As Integer

    End Interface

    ''' <summary>
    ''' The media service of the core (clsHSMedia, on the plug-in API port): a client picks a
    ''' player plug-in with SetPlugin, and every other call is passed on to that plug-in.
    ''' </summary>
    Public Interface IMediaAPI_HS
        Inherits IMediaAPI_3

        Function CurrentlyPlaying() As Lib_Entry_Key
        Function CurrentPlayList() As Lib_Entry_Key()
        Function CurrentPlayListAdd(ByVal TrackKeys As Lib_Entry_Key()) As Boolean
        Sub CurrentPlayListClear()
        Function CurrentPlayListCount() As Integer
        Function CurrentPlayListRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry_Key()
        Function CurrentPlayListSet(ByVal TrackKeys As Lib_Entry_Key()) As Boolean
        Function LibGetAlbums(ByVal artist As String, genre As String, ByVal Lib_Type As UInt16) As String()
        Function LibGetArtists(ByVal album As String, genre As String, ByVal Lib_Type As UInt16) As String()
        Function LibGetEntry(ByVal Key As Lib_Entry_Key) As Lib_Entry
        Function LibGetGenres(ByVal Lib_Type As UInt16) As String()
        Function LibGetLibrary() As Lib_Entry()
        Function LibGetLibrarybyLibType(ByVal Lib_Type As UInt16) As Lib_Entry()
        Function LibGetLibraryCount() As Integer
        Function LibGetLibraryCountbyEntryType(ByVal EntryType As eLib_Media_Type) As Integer
        Function LibGetLibraryCountbyLibType(ByVal Lib_Type As UInt16) As Integer
        Function LibGetLibraryCountbyType(ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type) As Integer
        Function LibGetLibraryRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry()
        Function LibGetLibraryRangebyEntryType(ByVal Start As Integer, ByVal Count As Integer, ByVal EntryType As eLib_Media_Type) As Lib_Entry()
        Function LibGetLibraryRangebyLibType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UInt16) As Lib_Entry()
        Function LibGetLibraryRangebyType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UInt16, ByVal EntryType As eLib_Media_Type) As Lib_Entry()
        Function LibGetLibraryTypes() As Lib_Type()
        Function LibGetPlaylists(Optional ByVal Lib_Type As UInt16 = 0) As Playlist_Entry()
        Function LibGetPlaylistTracks(ByVal Playlist As Playlist_Entry) As Lib_Entry()
        Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String, ByVal Lib_Type As UInt16) As Lib_Entry_Key()
        ReadOnly Property LibLoading As Boolean
        Sub Play(ByVal Key As Lib_Entry_Key)
        Sub PlayGenre(ByVal GenreName As String, ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type)
        Sub PlayGenreAt(ByVal GenreName As String, ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type, ByVal Start_Track As Lib_Entry_Key)
        Function Playlist_Add(ByVal Playlist As Playlist_Entry) As Boolean
        Function Playlist_Add_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean
        Function Playlist_Add_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys As Lib_Entry_Key()) As Boolean
        Function Playlist_Delete(ByVal Playlist As Playlist_Entry) As Boolean
        Function Playlist_Delete_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean
        Function Playlist_Delete_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys As Lib_Entry_Key()) As Boolean
        Sub PlayPlaylist(ByVal Playlist As Playlist_Entry)
        Sub PlayPlaylistAt(ByVal Playlist As Playlist_Entry, ByVal Start_Key As Lib_Entry_Key)
        Sub SetPlugin(ByVal plugin_name As String, ByVal plugin_instance As String)

    End Interface

End Namespace

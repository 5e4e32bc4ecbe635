Option Strict Off
Option Explicit On

Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service

''' <summary>
''' One service object serves every remote client. Each call looks up the plugin by the caller's
''' ClientId, so a client must call SetPlugin before any other member returns data.
''' </summary>
<Serializable()> _
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
<ScsService> _
Public Class clsHSMedia
    Inherits ScsService
    Implements IMediaAPI_HS

    ''' <summary>
    ''' Maps a remote client id to its chosen plugin. Each client has at most one entry, and entries
    ''' are only replaced, never removed on disconnect here.
    ''' </summary>
    Private MediaPlugins As New ConcurrentDictionary(Of Integer, HomeSeerAPI.IAllRemoteAPI)


    ''' <summary>
    ''' Sets the  media plugin during startup from the web client
    ''' </summary>
    Public Sub SetPlugin(ByVal plugin_name As String, ByVal plugin_instance As String) Implements IMediaAPI_HS.SetPlugin
        Dim MediaPlugin As PluginHolder
        ' This conversion runs outside the Try. A ClientId outside the Integer range raises
        ' OverflowException to the caller.
        Dim myID As Integer = CInt(Me.CurrentClient.ClientId)

        ' Any exception here is swallowed. The client then keeps whatever entry it had before, or
        ' none, and later calls fall back to empty results.
        Try

            ' Loop thru the plugins  to find it then add it
            For Each SVD As KeyValuePair(Of String, AbstractPluginHolder) In Global_Vars2.gHSPI.IOobjs
                ' Option Strict Off makes this an implicit narrowing cast from
                ' AbstractPluginHolder. A holder that is not a PluginHolder throws
                ' InvalidCastException, which ends the whole search with nothing registered.
                MediaPlugin = SVD.Value
                If MediaPlugin Is Nothing = False Then
                    ' Plugin and instance names are compared case-insensitively. "And" evaluates
                    ' both sides, so a Nothing name on either side throws, is caught, and stops
                    ' the search.
                    If MediaPlugin.PluginName.ToLower = plugin_name.ToLower And MediaPlugin.InstanceName.ToLower = plugin_instance.ToLower Then
                        ' Need to see if reconnect. If so remove old
                        If MediaPlugins.ContainsKey(myID) Then
                            Dim OldPlugin As HomeSeerAPI.IAllRemoteAPI = Nothing
                            MediaPlugins.TryRemove(myID, OldPlugin)
                        End If

                        ' TryAdd never overwrites an existing key, which is why any entry for this
                        ' client is removed first. Without that removal a reconnecting client
                        ' would keep its old plugin. The loop does not stop at the first match, so
                        ' a later holder with the same name and instance replaces an earlier one.
                        MediaPlugins.TryAdd(myID, MediaPlugin.obj_ref)

                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the current playing lib_entry
    ''' </summary>
    Public Function CurrentlyPlaying() As Lib_Entry_Key Implements IMediaAPI_HS.CurrentlyPlaying

        Try
            ' Item throws KeyNotFoundException when this client never called SetPlugin. The catch
            ' turns that, and any plugin failure, into Nothing.
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentlyPlaying
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    '''  Gets the current play list
    ''' </summary>
    Public Function CurrentPlayList() As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayList

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayList
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds a items to the current play list
    ''' </summary>
    Public Function CurrentPlayListAdd(ByVal TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.CurrentPlayListAdd

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayListAdd(TrackKeys)
        Catch
        End Try
        ' Return Nothing in a Boolean function yields False. Failure and a plugin reply of False
        ' look the same.
        Return Nothing

    End Function
    ''' <summary>
    ''' Clears the current play list
    ''' </summary>
    Public Sub CurrentPlayListClear() Implements IMediaAPI_HS.CurrentPlayListClear
        Try
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayListClear()
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Gets the number of items in the play list
    ''' </summary>
    Public Function CurrentPlayListCount() As Integer Implements IMediaAPI_HS.CurrentPlayListCount


        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayListCount
        Catch
        End Try

        ' Return Nothing in an Integer function yields 0. An unregistered client therefore reports
        ' an empty play list.
        Return Nothing

    End Function
    ''' <summary>
    '''  Gets the current playlist's tracks from index of Start and count of Count
    ''' </summary>
    Public Function CurrentPlayListRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayListRange

        Try
            ' Start and Count are passed to the plugin unchecked. Bounds handling is left to the
            ' plugin.
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayListRange(Start, Count)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Sets the current playlist to the given tracks
    ''' </summary>
    Public Function CurrentPlayListSet(ByVal TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.CurrentPlayListSet

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).CurrentPlayListSet(TrackKeys)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets all of the albums
    ''' </summary>
    Public Function LibGetAlbums(ByVal artist As String, genre As String, ByVal Lib_Type As UInt16) As String() Implements IMediaAPI_HS.LibGetAlbums

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetAlbums(artist, genre, Lib_Type)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    '''  Returns all of the artist
    ''' </summary>
    Public Function LibGetArtists(ByVal album As String, genre As String, ByVal Lib_Type As UInt16) As String() Implements IMediaAPI_HS.LibGetArtists

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetArtists(album, genre, Lib_Type)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    '''  Returns the lib_etnry given the key
    ''' </summary>
    Public Function LibGetEntry(ByVal Key As Lib_Entry_Key) As Lib_Entry Implements IMediaAPI_HS.LibGetEntry

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetEntry(Key)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    '''  Gets all of the genres
    ''' </summary>
    Public Function LibGetGenres(ByVal Lib_Type As UInt16) As String() Implements IMediaAPI_HS.LibGetGenres

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetGenres(Lib_Type)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the root of the library or an array that has a single entry with nothing in its children.
    ''' </summary>
    Public Function LibGetLibrary() As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrary

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibrary()
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the root of the library based on Lib_Type or an array that has a single entry with nothing in its children.
    ''' </summary>
    Public Function LibGetLibrarybyLibType(ByVal Lib_Type As UInt16) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrarybyLibType


        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibrarybyLibType(Lib_Type)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the number of items in the library
    ''' </summary>
    Public Function LibGetLibraryCount() As Integer Implements IMediaAPI_HS.LibGetLibraryCount


        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryCount
        Catch
        End Try

        ' Yields 0 on any failure, the same as an empty library.
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets the number of items in the library based on type
    ''' </summary>
    Public Function LibGetLibraryCountbyEntryType(ByVal EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyEntryType


        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryCountbyEntryType(EntryType)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Gets the number of items in the library based on libtype
    ''' </summary>
    Public Function LibGetLibraryCountbyLibType(ByVal Lib_Type As UInt16) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyLibType


        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryCountbyLibType(Lib_Type)
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Gets the number of items in the library based on type
    ''' </summary>
    Public Function LibGetLibraryCountbyType(ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyType

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryCountbyType(Lib_Type, EntryType)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a range of lib_Entries from Start to Start + Count -1
    ''' </summary>
    Public Function LibGetLibraryRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRange

        Try
            ' Range covers Start to Start + Count - 1, for example Start 10 and Count 5 gives
            ' entries 10 through 14. Out-of-range values are left to the plugin.
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryRange(Start, Count)
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    '''  Returns a range based on entry type
    ''' </summary>
    Public Function LibGetLibraryRangebyEntryType(ByVal Start As Integer, ByVal Count As Integer, ByVal EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyEntryType

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryRangebyEntryType(Start, Count, EntryType)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns a range based on Lib Type
    ''' </summary>
    Public Function LibGetLibraryRangebyLibType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UInt16) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyLibType

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryRangebyLibType(Start, Count, LibType)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a range based on Lib Type and entry type
    ''' </summary>
    Public Function LibGetLibraryRangebyType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UInt16, ByVal EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyType

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryRangebyType(Start, Count, LibType, EntryType)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Gets all the lib types the plug-ins
    ''' </summary>
    Public Function LibGetLibraryTypes() As Lib_Type() Implements IMediaAPI_HS.LibGetLibraryTypes

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetLibraryTypes
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    '''   Returns all play lists based on Type
    ''' </summary>
    Public Function LibGetPlaylists(Optional ByVal Lib_Type As UInt16 = 0) As Playlist_Entry() Implements IMediaAPI_HS.LibGetPlaylists

        Try
            ' When Lib_Type is omitted, 0 is sent to the plugin.
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetPlaylists(Lib_Type)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Gets all the tracks of a play list
    ''' </summary>
    Public Function LibGetPlaylistTracks(ByVal Playlist As Playlist_Entry) As Lib_Entry() Implements IMediaAPI_HS.LibGetPlaylistTracks
        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetPlaylistTracks(Playlist)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    '''  Gets the Lib_Entry_Key based on artist, album and genre
    ''' </summary>
    Public Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String, ByVal Lib_Type As UInt16) As Lib_Entry_Key() Implements IMediaAPI_HS.LibGetTracks
        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibGetTracks(artist, album, genre, Lib_Type)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Returns a boolean if loading process is running
    ''' </summary>
    Public ReadOnly Property LibLoading() As Boolean Implements IMediaAPI_HS.LibLoading
        Get
            Try
                Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).LibLoading
            Catch
            End Try
            ' Yields False on failure, so an unreachable plugin reads as "not loading".
            Return Nothing
        End Get

    End Property
    ''' <summary>
    '''  Plays a lib_ entry based on key
    ''' </summary>
    Public Sub Play(ByVal Key As Lib_Entry_Key) Implements IMediaAPI_HS.Play

        Try
            ' Failures are swallowed, so the caller gets no sign that playback did not start.
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Play(Key)
        Catch
        End Try

    End Sub
    ''' <summary>
    '''  Plays a single genre
    ''' </summary>
    Public Sub PlayGenre(ByVal GenreName As String, ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type) Implements IMediaAPI_HS.PlayGenre

        Try
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).PlayGenre(GenreName, Lib_Type, EntryType)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Plays single genre starting with the start_track
    ''' </summary>
    Public Sub PlayGenreAt(ByVal GenreName As String, ByVal Lib_Type As UInt16, ByVal EntryType As eLib_Media_Type, ByVal Start_Track As Lib_Entry_Key) Implements IMediaAPI_HS.PlayGenreAt

        Try
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).PlayGenreAt(GenreName, Lib_Type, EntryType, Start_Track)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Added a new playlist
    ''' </summary>
    Public Function Playlist_Add(ByVal Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Add

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Add(Playlist)
        Catch
        End Try

        ' Yields False on failure, so a missing plugin looks like a rejected add.
        Return Nothing

    End Function
    ''' <summary>
    '''  Adds a track to the playlist
    ''' </summary>
    Public Function Playlist_Add_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Add_Track

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Add_Track(Playlist, TrackKey)
        Catch
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Adds a array to the playlist
    ''' </summary>
    Public Function Playlist_Add_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.Playlist_Add_Tracks

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Add_Tracks(Playlist, TrackKeys)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Deletes a playlist
    ''' </summary>
    Public Function Playlist_Delete(ByVal Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Delete

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Delete(Playlist)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Deletes a track from a playlist
    ''' </summary>
    Public Function Playlist_Delete_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Track

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Delete_Track(Playlist, TrackKey)
        Catch
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Deletes a array of tracks
    ''' </summary>
    Public Function Playlist_Delete_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys As Lib_Entry_Key()) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Tracks

        Try
            Return MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).Playlist_Delete_Tracks(Playlist, TrackKeys)
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Plays the given playlist
    ''' </summary>
    Public Sub PlayPlaylist(ByVal Playlist As Playlist_Entry) Implements IMediaAPI_HS.PlayPlaylist

        Try
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).PlayPlaylist(Playlist)
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Plays play list starting with the start_key
    ''' </summary>
    Public Sub PlayPlaylistAt(ByVal Playlist As Playlist_Entry, ByVal Start_Key As Lib_Entry_Key) Implements IMediaAPI_HS.PlayPlaylistAt

        Try
            MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)).PlayPlaylistAt(Playlist, Start_Key)
        Catch
        End Try
    End Sub

    Public Sub PlayMatch(ByVal MatchInfo As Play_Match_Info) Implements IMediaAPI_HS.PlayMatch

        Try
            ' PlayMatch requires the plugin to implement IMediaAPI_2. Otherwise the DirectCast
            ' throws, and the catch turns the call into a silent no-op.
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_2).PlayMatch(MatchInfo)
        Catch
        End Try
    End Sub
    Public Function GetMatch(ByVal QData As Query_Object) As Response_Object Implements IMediaAPI_HS.GetMatch

        Try
            ' Requires IMediaAPI_3. A plugin that lacks it gives Nothing, just like an
            ' unregistered client.
            Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).GetMatch(QData)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Function Playlist_Add_Matched_Tracks(ByVal Playlist As Playlist_Entry, ByVal MatchInfo As Play_Match_Info) As Boolean Implements IMediaAPI_HS.Playlist_Add_Matched_Tracks

        Try
            Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Playlist_Add_Matched_Tracks(Playlist, MatchInfo)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Sub Pause() Implements IMediaAPI_HS.Pause
        Try
            ' Requires IMediaAPI_3. A plugin without it, or a client with no registered plugin,
            ' makes this a silent no-op.
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Pause()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Amount and Direction are forwarded unchanged. The default Direction is whatever value 2 maps
    ''' to in eVolumeDirection.
    ''' </summary>
    Public Sub AdjustVolume(ByVal Amount As Integer, Optional Direction As eVolumeDirection = eVolumeDirection.Exact) Implements IMediaAPI_HS.AdjustVolume
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).AdjustVolume(Amount, Direction)
        Catch

        End Try
    End Sub

    Public Sub Halt() Implements IMediaAPI_HS.Halt
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Halt()
        Catch ex As Exception
            Dim Result As String
            If (Me Is Nothing) Then
                Result = ex.Message
            ElseIf (Me.CurrentClient Is Nothing) Then
                Result = ex.Message
            ElseIf (Me.MediaPlugins Is Nothing) Then
                Result = ex.Message
            End If
        End Try
    End Sub

    Public Sub Mute(ByVal Mode As mute_modes) Implements IMediaAPI_HS.Mute
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Mute(Mode)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' There is no Return after the catch, so a failure falls off the end of the getter. It then
    ''' yields the default value of mute_modes.
    ''' </summary>
    Public ReadOnly Property Muted() As mute_modes Implements IMediaAPI_HS.Muted
        Get
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Muted
            Catch

            End Try
        End Get
    End Property

    ''' <summary>
    ''' A failure falls through and yields 0. That cannot be told apart from a real position of 0.
    ''' </summary>
    Public ReadOnly Property PlayerPosition() As Integer Implements IMediaAPI_HS.PlayerPosition
        Get
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).PlayerPosition
            Catch

            End Try
        End Get
    End Property

    Public Sub Repeat(ByVal Mode As repeat_modes) Implements IMediaAPI_HS.Repeat
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Repeat(Mode)
        Catch ex As Exception
            Dim Result As String
            Result = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' A failure falls through and yields the default value of repeat_modes.
    ''' </summary>
    Public ReadOnly Property Repeating() As repeat_modes Implements IMediaAPI_HS.Repeating
        Get
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Repeating
            Catch

            End Try
        End Get
    End Property

    ''' <summary>
    ''' PlaylistKey defaults to -1 and is passed through to the plugin as is.
    ''' </summary>
    Public Sub SelectTrack(ByVal TrackKey As Integer, Optional PlaylistKey As Integer = -1) Implements IMediaAPI_HS.SelectTrack
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).SelectTrack(TrackKey, PlaylistKey)
        Catch

        End Try
    End Sub

    Public Sub Shuffle(ByVal Mode As shuffle_modes) Implements IMediaAPI_HS.Shuffle
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Shuffle(Mode)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' A failure falls through and yields the default value of shuffle_modes.
    ''' </summary>
    Public ReadOnly Property Shuffled() As shuffle_modes Implements IMediaAPI_HS.Shuffled
        Get
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Shuffled
            Catch

            End Try
        End Get
    End Property

    Public Sub SkipTracks(ByVal SkipValue As Integer) Implements IMediaAPI_HS.SkipTracks
        Try
            DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).SkipTracks(SkipValue)
        Catch

        End Try
    End Sub

    Public Sub SkipToTrack(ByVal TrackName As String) Implements IMediaAPI_HS.SkipToTrack
        ' This call has no Try, unlike the other members. An unregistered client, or a plugin that
        ' does not implement IMediaAPI_3, raises the exception to the remote caller.
        DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).SkipToTrack(TrackName)
    End Sub
    ''' <summary>
    ''' A failure falls through and yields the default value of player_state_values. It does not
    ''' report an error state.
    ''' </summary>
    Public ReadOnly Property State() As player_state_values Implements IMediaAPI_HS.State
        Get
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).State
            Catch

            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets the player volume
    ''' </summary>
    Public ReadOnly Property Volume() As Integer Implements IMediaAPI_HS.Volume
        Get

            ' A failure falls through and yields 0, which looks the same as a real volume of 0.
            Try
                Return DirectCast(MediaPlugins.Item(CInt(Me.CurrentClient.ClientId)), IMediaAPI_3).Volume
            Catch

            End Try
        End Get
    End Property
End Class

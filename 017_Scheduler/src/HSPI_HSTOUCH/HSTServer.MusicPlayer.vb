' Handles music-player requests from a client connection by turning a pipe-delimited parameter
' string into a call on a player API and writing one reply back to the sender. Each handler
' follows the same order: split Command_Args.parms on "|", resolve a clsMusicAPIHold through
' Module1.GetMusicAPI, check the field count, call the API inside a Try, then reply. Every reply
' starts with the request id and ends with Chr(2). Lists are joined with Chr(3), and the
' current-playlist reply uses Chr(3) between fields and Chr(4) between tracks. Option Strict Off
' permits both the implicit Integer-to-enum assignment in PlayerCommand and the late-bound member
' reads in PlayerPlayList.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Text
Imports HomeSeerAPI
Imports System.Net.Sockets
Imports Microsoft.VisualBasic
Imports System.Reflection

Namespace HSPI_HSTOUCH

    Partial Friend Class HSTServer


        'commands are double pipe delimited
        'fields within commands are single pipe delimited
#Region "music commands"

        ''' <summary>
        ''' Carries out one player action chosen by the numeric code at index 2 of the split
        ''' parameters. Index 3 is read twice, once as a number (ExtraInt) and once as raw text
        ''' (ExtraString), so a single extra field can serve both numeric and text commands. Artist
        ''' and album come from indexes 4 and 5 and are used only when adding a track.
        ''' </summary>
        Protected Sub MusicCommand_PlayerCommand(Command_Args As Command_Data)
            'cmd=player command info
            'fields:
            ' field0 =cmd
            ' field1 =  id  ' unique identifier of player
            ' field2 =  music_command: 'play'=1, 'pause'=2, 'play if paused'=3,'stop'=6,'track next'=7,'track previous'=8,'play'=5, 'volume up'=11, 'volume down'=12, 'mute'=14, 'unmute'=15, 'shuffle toggle'=16, 'set shuffle type'=17, 'set repeat type'=18, 'set volume'=13, 'skip to track'=10, 'player position'=19,'Add Current Playlist'=9,'Clear current playlist'=20
            ' field3 = extra param for some commands
            ' field4 =  String containing the name of the artist when using Add Track to playlist
            ' field5 =  String containing the name of the album when using Add Track to playlist
            'return:
            'ask=player command|id|command
            ' id player address
            ' command is command

            Dim dataParsed() As String = Nothing

            Try
                ' Index 0 holds the command name and index 1 the player id, so the action code
                ' sits at index 2. For example, "player command|3|13|40" splits into four
                ' elements: code 13 (set volume) and extra value 40.
                dataParsed = Split(Command_Args.parms, "|")
            Catch ex As Exception
                dataParsed = Nothing
            End Try

            Dim NewClsMusicAPI As clsMusicAPIHold = Nothing
            ' The holder is read only after this call. If it or its API is still Nothing, the
            ' request gets a plain ERROR reply and no player action runs.
            Module1.GetMusicAPI(dataParsed, Command_Args.sender, Command_Args.id, NewClsMusicAPI)
            If NewClsMusicAPI Is Nothing OrElse NewClsMusicAPI.API Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                Exit Sub
            End If
            ' With fewer than three fields there is no action code at index 2, so the request is
            ' rejected before any conversion.
            If dataParsed.Length < 3 Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                Exit Sub
            End If

            ' The action code is converted from the text of field 2 and becomes the selector for
            ' the Select Case below.
            Dim command As Integer = Module1.GetStringNumber(dataParsed(2))

            ' These defaults mark "not supplied". A missing field 3 leaves ExtraInt at -1, which
            ' the shuffle, repeat and volume cases reject. It also leaves ExtraString empty, which
            ' the seek and position cases reject.
            Dim ExtraInt As Integer = -1
            Dim ExtraString As String = ""
            Dim sArtist As String = ""
            Dim sAlbum As String = ""
            ' The nested checks read only fields that exist, so short requests keep the defaults.
            ' A four-element request (UBound 3) sets ExtraInt and ExtraString but leaves artist
            ' and album as "".
            If UBound(dataParsed) >= 3 Then
                ExtraInt = Module1.GetStringNumber(dataParsed(3))
                ExtraString = dataParsed(3)
                If UBound(dataParsed) >= 4 Then
                    sArtist = dataParsed(4)
                    If UBound(dataParsed) >= 5 Then
                        sAlbum = dataParsed(5)
                    End If
                End If
            End If

            ' Option Strict Off lets the integer be assigned straight to the enum. A code that
            ' matches no music_commands member still holds its number and falls through to Case
            ' Else.
            Dim hs_command As music_commands = command
            ' Logs both the raw number and the enum name. For a code with no matching member, the
            ' enum's ToString yields the number itself.
            WriteDebug("PlayerCommand: " & command.ToString & "->" & hs_command.ToString)
            ' Each case wraps its single API call in its own Try. On an exception it sends ERROR
            ' and leaves with Exit Sub, so the ReplySuccess at the end runs only when the chosen
            ' action completed.
            Select Case hs_command
                Case music_commands.prev_playlist
                    Try

                    Catch ex As Exception

                    End Try
                ' Play maps to API.Play. The separate playstart code (5) further down calls
                ' StartPlay instead.
                Case music_commands.play
                    Try
                        NewClsMusicAPI.API.Play()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try

                Case music_commands.pause
                    Try
                        NewClsMusicAPI.API.Pause()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try

                Case music_commands.play_if_paused
                    Try
                        NewClsMusicAPI.API.PlayIfPaused()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.stop
                    Try
                        NewClsMusicAPI.API.StopPlay()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.track_next
                    Try
                        NewClsMusicAPI.API.TrackNext()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.track_previous
                    Try
                        NewClsMusicAPI.API.TrackPrev()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.playstart
                    Try
                        NewClsMusicAPI.API.StartPlay()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.volume_up
                    Try
                        NewClsMusicAPI.API.VolumeUp()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.volume_down
                    Try
                        NewClsMusicAPI.API.VolumeDown()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.mute
                    Try
                        NewClsMusicAPI.API.Mute()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.unmute
                    Try
                        NewClsMusicAPI.API.UnMute()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.shuffle_toggle
                    Try
                        NewClsMusicAPI.API.ShuffleToggle()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.shuffle
                    ' The value must be present and non-negative. Zero passes this check, so a
                    ' client can still send 0 to switch shuffle off.
                    If ExtraInt < 0 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Shuffle) Missing " & Chr(2))
                        Exit Sub
                    End If
                    Try
                        ' ExtraInt is assigned to the Shuffle property without range checking. Any
                        ' rejection of the value has to come from the API as an exception, which
                        ' becomes an ERROR reply.
                        NewClsMusicAPI.API.Shuffle = ExtraInt
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.repeat
                    ' Same presence rule as shuffle: a missing field 3 leaves -1 and produces the
                    ' "Repeat Missing" reply instead of calling the API.
                    If ExtraInt < 0 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Repeat) Missing " & Chr(2))
                        Exit Sub
                    End If
                    Try
                        NewClsMusicAPI.API.Repeat = ExtraInt
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.set_volume
                    ' For "player command|3|13|40" ExtraInt is 40, so this check passes and the
                    ' API volume is set to 40. Without field 3 the request stops here.
                    If ExtraInt < 0 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Volume) Missing " & Chr(2))
                        Exit Sub
                    End If
                    Try
                        NewClsMusicAPI.API.Volume = ExtraInt
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                Case music_commands.track_seek
                    ' Split elements are strings, but the guard keeps Trim from failing if
                    ' ExtraString were ever Nothing. A name made only of spaces counts as missing.
                    If ExtraString Is Nothing Then ExtraString = ""
                    If ExtraString.Trim.Length = 0 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Track Name) Missing " & Chr(2))
                        Exit Sub
                    End If
                    Try
                        ' The track is passed by the text of field 3, untrimmed, exactly as the
                        ' client sent it.
                        NewClsMusicAPI.API.SkipToTrack(ExtraString)
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                ' Position uses the raw string rather than ExtraInt, so whatever format the client
                ' sends reaches PlayerPosition unchanged. Only a blank value is rejected.
                Case music_commands.position
                    If ExtraString Is Nothing Then ExtraString = ""
                    If ExtraString.Trim.Length = 0 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (position) Missing " & Chr(2))
                        Exit Sub
                    End If
                    Try
                        NewClsMusicAPI.API.PlayerPosition = ExtraString
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                ' Unlike the other parameterised commands, add has no presence check. Missing
                ' fields 3 to 5 reach AddTrackToCurrentPlaylist as empty strings.
                Case music_commands.add
                    Try
                        NewClsMusicAPI.API.AddTrackToCurrentPlaylist(ExtraString, sArtist, sAlbum)
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try


                Case music_commands.clear_playlist
                    Try
                        NewClsMusicAPI.API.ClearCurrentPlaylist()
                    Catch ex As Exception
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                        Exit Sub
                    End Try
                ' Reached for any code not listed above, including values with no enum member. It
                ' answers with a distinct "Unknown Command" error and skips ReplySuccess.
                Case Else
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Unknown Command " & Chr(2))
                    Exit Sub
            End Select

            ' Only reached when a case finished without Exit Sub, so a client receives either one
            ' error or one success reply, never both.
            ReplySuccess(Command_Args)

        End Sub

        ''' <summary>
        ''' Returns library listings chosen by a mode number at index 2. The split array is stored
        ''' on Command_Args.dataArray rather than in a local variable. Each mode checks that its own
        ''' filter fields exist, calls one API list method and joins the result with Chr(3).
        ''' </summary>
        Protected Sub MusicCommand_PlayerGetList(Command_Args As Command_Data)
            'cmd=player get list
            'fields:
            ' field0 =cmd
            ' field1 = id
            ' field2 =  mode: 0=none, get track list (by title)=1, get album list=2, get artist list=3, get playlist tracks=4, get genres=5, get playlists=6
            ' field3-4 = filters for modes 1-4
            '    mode 1 f3=album name, f4=artist name
            '    mode 2 f3= genre f4=sort
            '    mode 3 f3= genre f4=sort
            '    mode 4 f3=playlist name
            'return:
            'ask=player get playlist tracks|id|list seperated by Chr(3)
            ' list= title:artist:album:time in ms
            ' id player address

            Dim sList() As String

            Dim NewClsMusicAPI As clsMusicAPIHold = Nothing

            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try
            Module1.GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, NewClsMusicAPI)
            ' OrElse stops at the first true condition, so the field count is examined only when a
            ' holder was returned. The same combined check covers a missing API and a request too
            ' short to carry a mode.
            If NewClsMusicAPI Is Nothing OrElse Command_Args.dataArray.Length < 3 OrElse NewClsMusicAPI.API Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                Exit Sub
            End If
            ' The mode text is trimmed before conversion, so " 2 " selects mode 2.
            Dim mode As Integer = Module1.GetStringNumber(Command_Args.dataArray(2).Trim)


            Select Case mode
                ' Mode 1 requires six fields. Indexes 3, 4 and 5 are trimmed and passed in that
                ' order to LibGetTracks.
                Case 1
                    'Get Track List - if called with only cmd and ID then we assume we want to list all tracks
                    'This is going to bog down PHP and the server on big libraries, I don't recommend this approach.
                    If Command_Args.dataArray.Length < 6 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 1" & Chr(2))
                        Exit Sub
                    End If

                    Try
                        sList = NewClsMusicAPI.API.LibGetTracks(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim)


                    Catch
                        ' An exception is turned into Nothing so that failure and a null result
                        ' share the single "call failed" reply below.
                        sList = Nothing
                    End Try
                    If sList Is Nothing Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If

                    ' An empty array is treated the same as a failed call, so the client never
                    ' receives an id with an empty list.
                    If sList.Length < 1 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If
                    ' Sorting happens only when both index 3 and index 4 are blank. For example,
                    ' "player get list|3|1|||x" is sorted, while a request naming an album is
                    ' returned in the order the API gave.
                    If Command_Args.dataArray(3).Trim = "" And Command_Args.dataArray(4).Trim = "" Then
                        sList = SortArray(sList)
                    End If

                    ' For a result of three entries the reply is the id, "|", the entries
                    ' separated by Chr(3), and a closing Chr(2). No trailing Chr(3) is added
                    ' because Join places separators only between items.
                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Mode 2 needs five fields: genre at index 3 and sort at index 4, both trimmed
                ' before the call.
                Case 2
                    'Get Album List
                    'Filters for mode 2 are Genre, Sort
                    If Command_Args.dataArray.Length < 5 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 2" & Chr(2))
                        Exit Sub
                    End If
                    Try
                        sList = NewClsMusicAPI.API.LibGetAlbums(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)


                    Catch
                        sList = Nothing
                    End Try
                    ' The null-or-empty test uses OrElse, so Length is read only when the array
                    ' exists.
                    If sList Is Nothing OrElse sList.Length < 1 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If

                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Mode 3 needs the same five fields as mode 2 and passes genre and sort to
                ' LibGetArtists.
                Case 3
                    'Get Artist List
                    'Filters for mode 3: Genre, Sort
                    If Command_Args.dataArray.Length < 5 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 3" & Chr(2))
                        Exit Sub
                    End If

                    Try
                        sList = NewClsMusicAPI.API.LibGetArtists(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)


                    Catch
                        sList = Nothing
                    End Try
                    ' Or evaluates both sides, but the right side is guarded by its own null
                    ' check, so the test stays equivalent to the null-or-empty check in mode 2.
                    If sList Is Nothing Or (Not sList Is Nothing AndAlso sList.Length < 1) Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If

                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Mode 4 needs only four fields: the playlist name at index 3. A null or empty
                ' result is answered with "No Data" rather than an error, so an empty playlist
                ' reads as data to the client.
                Case 4
                    'Get Playlist tracks
                    If Command_Args.dataArray.Length < 4 Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 4" & Chr(2))
                        Exit Sub
                    End If
                    Try
                        sList = NewClsMusicAPI.API.LibGetPlaylistTracks(Command_Args.dataArray(3).Trim)
                    Catch
                        sList = Nothing
                    End Try
                    If sList Is Nothing Then
                        Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                        Exit Sub
                    End If
                    If sList.Length < 1 Then
                        Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                        Exit Sub
                    End If

                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Modes 5 and 6 take no filters, so the only field requirement is the
                ' three-element minimum checked before the Select.
                Case 5
                    'Get Genre list
                    Try
                        sList = NewClsMusicAPI.API.LibGetGenres()
                    Catch
                        sList = Nothing
                    End Try
                    If sList Is Nothing Or (Not sList Is Nothing AndAlso sList.Length < 1) Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If

                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Playlists are listed the same way as genres: a failed or empty result gives
                ' "call failed", otherwise the names are joined with Chr(3).
                Case 6
                    'Get Playlists
                    Try
                        sList = NewClsMusicAPI.API.LibGetPlaylists()

                    Catch
                        sList = Nothing
                    End Try
                    If sList Is Nothing Or (Not sList Is Nothing AndAlso sList.Length < 1) Then
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                        Exit Sub
                    End If
                    Command_Args.sender.SendData(Command_Args.id & "|" & Join(sList, Chr(3)) & Chr(2))
                    Exit Sub

                ' Any other mode is rejected here, including 0, which the header lists as "none".
                Case Else
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - bad mode" & Chr(2))
                    Exit Sub

            End Select

        End Sub

        ''' <summary>
        ''' Starts playback from a selection described by eight values at indexes 2 to 9. Index 2
        ''' carries what the header calls field 1 (playlist) and index 9 carries field 8 (path).
        ''' Each value is trimmed and passed positionally to PlayMusic.
        ''' </summary>
        Protected Sub MusicCommand_PlayerPlay(Command_Args As Command_Data)
            'cmd=player play
            'fields:
            '0 = cmd
            '1 = id
            ' field1 =  playlist
            '    0=never played (default music)
            '    1=most played
            '    2=most recently played
            ' field 2 = Artist
            ' field 3 = album
            ' Field 4 = genre
            ' Field 5 = Shuffle: Shuffle option follows player convention:
            '    -1 = player default
            '     0 = shuffle off
            '     1 = shuffle songs
            '     2 = shuffle albums
            ' Field 6 = Repeat: Repeat option follows player convention:
            '     0 = no repeat
            '     1 = repeat all
            '     2 = repeat one
            ' field 7 = title
            ' field 8 = Path: if this parameter contains an asterisk (*) then this is a URL track.  If a URL track starts with HTTP then this is a QuickTime stream.  If it starts with RTSP then it is a Real stream.
            ' field 9 = custom: Name of a custom itunes playlist to play.  Fields 2-7 are ignored when this parameter is present.

            ' Note: all fields may be empty are entered as -1

            '
            'return:
            'ask=player play|id
            ' id player address

            Dim NewClsMusicAPI As clsMusicAPIHold = Nothing

            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try
            Module1.GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, NewClsMusicAPI)
            If NewClsMusicAPI Is Nothing OrElse NewClsMusicAPI.API Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                Exit Sub
            End If

            ' Ten elements are needed: command name, id and the eight music values. Fields the
            ' client does not use must still be present, for example as -1, to reach this count.
            If Command_Args.dataArray.Length < 10 Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR - Need all 8 music parameters" & Chr(2))
                Exit Sub
            End If

            Try
                ' Argument order matters: PlayMusic receives the values in index order 2 through
                ' 9. Inserting or dropping a field shifts every later argument.
                NewClsMusicAPI.API.PlayMusic(Command_Args.dataArray(2).Trim, Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim, Command_Args.dataArray(6).Trim, Command_Args.dataArray(7).Trim, Command_Args.dataArray(8).Trim, Command_Args.dataArray(9).Trim)
            Catch ex As Exception
                Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                Exit Sub
            End Try

            ' Sent only after PlayMusic returns without throwing. An exception has already replied
            ' ERROR and exited.
            ReplySuccess(Command_Args)

        End Sub

        ''' <summary>
        ''' Returns the current playlist as tracks separated by Chr(4), each with name, artist,
        ''' album and length separated by Chr(3). The error codes are distinct: ERROR-1 for no API,
        ''' ERROR-2 for no or empty playlist, ERROR-3 for an exception.
        ''' </summary>
        Protected Sub MusicCommand_PlayerPlayList(Command_Args As Command_Data)

            Dim NewClsMusicAPI As clsMusicAPIHold = Nothing             'interface with the currently selected music API

            ' The outer Try catches anything the inner handlers do not. It logs the message
            ' through WriteMon and replies ERROR-3 with that message.
            Try
                Dim arrplaylist() As Object
                Dim i As Integer

                Dim sBuilder As New StringBuilder()

                Try
                    Command_Args.dataArray = Split(Command_Args.parms, "|")
                Catch ex As Exception
                    Command_Args.dataArray = Nothing
                End Try

                Module1.GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, NewClsMusicAPI)
                If NewClsMusicAPI Is Nothing OrElse NewClsMusicAPI.API Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-1" & Chr(2))
                    Exit Sub
                End If

                Try
                    ' The result is an Object array, so its elements' members are reached by late
                    ' binding below, which Option Strict Off allows.
                    arrplaylist = NewClsMusicAPI.API.GetCurrentPlaylist
                Catch
                    arrplaylist = Nothing
                End Try

                If arrplaylist Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                    Exit Sub
                End If
                If arrplaylist.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                    Exit Sub
                End If

                Command_Args.sRet = ""
                For i = 0 To arrplaylist.Length - 1

                    Try
                        ' Each member is read in its own Try, so a missing or failing member
                        ' leaves its field empty while the separator is still appended, keeping
                        ' four fields per track. A track with no album becomes name, Chr(3),
                        ' artist, Chr(3), Chr(3), length, Chr(4).
                        With arrplaylist(i)
                            Try
                                sBuilder.Append(.name.ToString)
                            Catch ex As Exception

                            End Try
                            sBuilder.Append(Chr(3))
                            Try
                                sBuilder.Append(.artist.ToString)
                            Catch ex As Exception

                            End Try
                            sBuilder.Append(Chr(3))
                            Try
                                sBuilder.Append(.album.ToString)
                            Catch ex As Exception

                            End Try
                            sBuilder.Append(Chr(3))
                            Try
                                sBuilder.Append(.length.ToString)
                            Catch ex As Exception

                            End Try
                            sBuilder.Append(Chr(4))

                        End With
                    Catch ex As Exception
                        ' An error for one track abandons the whole reply. The client gets ERROR-3
                        ' with the message instead of a partial list.
                        Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
                        Exit Sub
                    End Try
                Next
                Command_Args.sRet = sBuilder.ToString
                ' Removes the Chr(4) written after the last track, so separators appear only
                ' between tracks. Two tracks "A…Chr(4)B…Chr(4)" become "A…Chr(4)B…".
                Command_Args.sRet = Command_Args.sRet.TrimEnd(Chr(4))
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

            Catch ex As Exception
                ' Logs under "HSTouch Server ERROR" before the client is told, so the failure is
                ' recorded even though the reply carries the same message.
                Call WriteMon("HSTouch Server ERROR", "Exception in MusicCommand_PlayerPlayList line  : " & ex.Message, "", 0, "HomeSeer", 0, True)
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
                Exit Sub

            End Try
        End Sub

#End Region


    End Class

End Namespace

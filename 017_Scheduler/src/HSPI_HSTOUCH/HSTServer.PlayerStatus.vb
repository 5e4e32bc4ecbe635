' Answers HSTouch client requests for music player status and for a set of other commands. Each
' handler takes a Command_Data and replies to its sender with the id, a pipe and a payload,
' followed by STX. The music handlers split parms, get a player interface through GetMusicAPI and
' read its properties one at a time into a pipe-separated reply, putting in placeholder values
' where a property fails. The other handlers read fields from dataArray. One looks up an INI
' setting in a file that IsRelativeSettingsFile has checked. The rest find connected clients by
' name in ClientTable under its SyncRoot lock and forward a rebuilt command to them, then reply ok
' or error with the id appended again.
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports HomeSeerAPI

Namespace HSPI_HSTOUCH
Partial Friend Class HSTServer

    '----------------------------------------- MUSIC COMMANDS -----------------------------------------
    Protected Sub MusicCommand_PlayerStatus(Command_Args As Command_Data)

        ' Builds nineteen pipe-separated fields in a fixed order: player state, volume, position,
        ' track, album, artist, album art path, mute, shuffle, repeat, duration, year, rating,
        ' played date, played count, sample rate, bit rate, comments and lyrics.
        Dim track, artist, album, state As String
        Dim hold As clsMusicAPIHold = Nothing

        ' If splitting throws, dataArray is left as Nothing and that is what GetMusicAPI receives.
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")             ' Break up incoming parms
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        ' hold starts as Nothing and can only be used if GetMusicAPI assigns it for the requested
        ' index.
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, hold)     'Get the music plugin interface if requested (index) is registered

        ' Without a player interface no field can be read, so the sender gets id|ERROR and nothing
        ' more.
        If (hold Is Nothing) OrElse (hold.API Is Nothing) Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
            Exit Sub
        End If

        ' sRet is cleared before the fields are appended, so the reply holds only this call's
        ' values; each field is followed by a pipe except the last.
        Command_Args.sRet = ""

        'Returns the player state on the server
        Try
            ' Each property has its own Try, so a plugin that throws on one member still yields a
            ' full reply; the failing field becomes a placeholder such as -1 and the later fields
            ' keep their positions.
            Command_Args.sRet &= hold.API.PlayerState.ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Returns the player volume
        Try
            Command_Args.sRet &= hold.API.Volume.ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Returns the player position
        Try
            Command_Args.sRet &= hold.API.PlayerPosition.ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Returns the artist, album, track, state

        '-- Station name (if Streaming) or song (if Playlist or track) track boject
        track = ""
        ' A CurrentTrack that throws and one that returns Nothing both end as an empty string, so
        ' the Trim check below never meets a null.
        Try
            track = hold.API.CurrentTrack
        Catch ex As Exception
            track = ""
        End Try
        If track Is Nothing Then
            track = ""
        End If

        '-- Station Title (if Streaming) of current song (not same as above?)
        If track.Trim = "" Then
            ' CurrentStreamTitle is used only when CurrentTrack is blank or whitespace, so the
            ' fourth field holds one value or the other, never both.
            Try
                track = hold.API.CurrentStreamTitle
            Catch ex As Exception
                track = ""
            End Try
            If track Is Nothing Then
                track = ""
            End If
        End If

        Command_Args.sRet &= track
        Command_Args.sRet &= "|"


        '-- Current Album name
        album = ""
        Try
            album = hold.API.CurrentAlbum
        Catch ex As Exception
            album = ""
        End Try
        If album Is Nothing Then
            album = ""
        End If
        Command_Args.sRet &= album
        Command_Args.sRet &= "|"

        '-- Current artist
        artist = ""
        Try
            artist = hold.API.CurrentArtist
        Catch ex As Exception
            artist = ""
        End Try
        If artist Is Nothing Then
            artist = ""
        End If
        Command_Args.sRet &= artist
        Command_Args.sRet &= "|"

        '-- Album Artwork
        state = ""
        ' The path is logged exactly as returned, before the null check; a Nothing path shows as
        ' an empty tail in the debug line.
        Try
            state = hold.API.CurrentAlbumArtPath
            WriteDebug("In PlayerStatus, Artworkfile as returned from music plugin: " & state)
        Catch ex As Exception
            state = ""
        End Try
        If state Is Nothing Then
            state = ""
        End If
        Command_Args.sRet &= state
        Command_Args.sRet &= "|"


        '-- Player Mute Status
        state = ""
        ' Unlike the numeric fields, mute falls back to the text False when the property throws.
        Try
            state = hold.API.PlayerMute.ToString
        Catch ex As Exception
            state = "False"
        End Try
        If state Is Nothing Then
            state = "False"
        End If
        Command_Args.sRet &= state
        Command_Args.sRet &= "|"


        'Returns the shuffle status
        Try
            ' CInt sends the numeric value of Shuffle rather than its ToString text; Repeat below
            ' is handled the same way.
            Command_Args.sRet &= CInt(hold.API.Shuffle).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Returns the repeat status
        Try
            Command_Args.sRet &= CInt(hold.API.Repeat).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        ' Holding the API as Object makes the CT members below late-bound, resolved at run time,
        ' so a plugin that lacks one throws and the matching Catch writes a placeholder.
        Dim m As Object = hold.API

        'Duration
        Try
            ' If a CT member returns Nothing, calling ToString on it throws, so that field also
            ' becomes -1.
            Command_Args.sRet &= CType(m.CTDuration, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'year
        Try
            Command_Args.sRet &= CType(m.CTYear, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Rating
        Try
            Command_Args.sRet &= CType(m.CTRating, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"


        'Played date
        Try
            ' The played date falls back to DateTime.MinValue formatted with the current culture,
            ' not to -1.
            Command_Args.sRet &= CType(m.CTPLayedDate, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= DateTime.MinValue.ToString
        End Try
        Command_Args.sRet &= "|"


        'PlayedCount
        Try
            Command_Args.sRet &= CType(m.CTPlayedCount, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"


        'SampleRate
        Try
            Command_Args.sRet &= CType(m.CTSampleRate, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'BitRate
        Try
            Command_Args.sRet &= CType(m.CTBitRate, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        'Comments
        Dim s1 As String = ""
        Try
            s1 = CType(m.CTComment, Object).ToString
        Catch ex As Exception
            s1 = ""
        End Try
        If s1 Is Nothing Then
            s1 = ""
        End If
        ' Comments and lyrics are free text, so any pipe inside them is replaced by a slash; left
        ' in, it would split into extra fields and shift everything after it.
        If s1.Trim <> "" Then
            s1 = Replace(s1, "|", "/")
        End If
        Command_Args.sRet &= s1 & "|"


        'Lyrics
        s1 = ""
        Try
            s1 = CType(m.CTLyrics, Object).ToString
        Catch ex As Exception
            s1 = ""
        End Try
        If s1 Is Nothing Then
            s1 = ""
        End If
        If s1.Trim <> "" Then
            s1 = Replace(s1, "|", "/")
        End If
        ' Lyrics are the last field, so no pipe follows them.
        Command_Args.sRet &= s1


        'Return the data
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & STX)

    End Sub

    ''' <summary>
    ''' Replies with the id and just two fields, the current track's duration and its comments,
    ''' using the same lookup, error reply and late-bound placeholders as MusicCommand_PlayerStatus.
    ''' </summary>
    Protected Sub MusicCommand_XXXXXXXXXXXXXX(Command_Args As Command_Data)
        Dim hold As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")             ' Break up incoming parms
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, hold)     'Get the music plugin interface if requested (index) is registered

        If (hold Is Nothing) OrElse (hold.API Is Nothing) Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & STX)
            Exit Sub
        End If


        Command_Args.sRet = ""
        ' As Object, CTDuration and CTComment are late-bound, so a member the plugin lacks ends in
        ' the Catch.
        Dim ctlib As Object = hold.API
        Dim s As String = ""

        '-- Duration
        Try
            Command_Args.sRet &= CType(ctlib.CTDuration, Object).ToString
        Catch ex As Exception
            Command_Args.sRet &= "-1"
        End Try
        Command_Args.sRet &= "|"

        '-- Comments
        s = ""
        Try
            s = CType(ctlib.CTComment, Object).ToString
        Catch ex As Exception
            s = ""
        End Try
        If s Is Nothing Then
            s = ""
        End If
        If s.Trim <> "" Then
            s = Replace(s, "|", "/")
        End If

        If s.Trim <> "" Then
            s = Replace(s, "|", "/")
        End If
        ' Comments are the last field, so the reply is id|duration|comments with no trailing pipe.
        Command_Args.sRet &= s

        'Return the data
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & STX)
    End Sub


    '----------------------------------------- OTHER COMMANDS -----------------------------------------
    Protected Sub OtherCommand_GetINISetting(Command_Args As Command_Data)
        ' Uses dataArray as it is already set on Command_Args, unlike the music handlers, which
        ' split parms themselves. Element 3 goes to GetSettingWithFile, 4 is the key and 5 the
        ' file name. With fewer than six elements an index throws, the Catch logs it and the
        ' sender gets no reply.
        Dim Ret As String
        Try
            Ret = ""
            WriteDebug("Got GetINISetting request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            WriteDebug("array 0:" & Command_Args.dataArray(3) & "->" & Command_Args.dataArray(4) & "->" & Command_Args.dataArray(5))

            Dim textfile As String
            ' An empty file name selects settings.ini.
            If Command_Args.dataArray(5) = "" Then
                textfile = "settings.ini"
            Else
                textfile = Command_Args.dataArray(5)
            End If

            ' A rejected file name is still answered, with nothing after id|.
            If Not IsRelativeSettingsFile(textfile) Then
                WriteDebug("GetINISetting request for file outside the settings folder ignored: " & textfile)
                Command_Args.sender.SendData(Command_Args.id + "|" & Ret + STX)
                Exit Sub
            End If

            Dim key As String = Command_Args.dataArray(4)

            ' longitude and latitude are mapped to gLongitude and gLatitude before the lookup;
            ' other keys pass through unchanged.
            If key = "longitude" Then key = "gLongitude"
            If key = "latitude" Then key = "gLatitude"

            Ret = GetSettingWithFile("", Command_Args.dataArray(3), key, "", textfile)

            Command_Args.sender.SendData(Command_Args.id + "|" & Ret + STX)
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only relative names with no parent-directory segment. Rooted names such as C:\x.ini
    ''' or \x.ini fail before the split. Each segment between either separator fails when it
    ''' contains two dots and is empty after trimming spaces and trailing dots: ..\x.ini fails on
    ''' '..', and '... ' fails too, while a..b.ini passes because letters remain.
    ''' </summary>
    Private Shared Function IsRelativeSettingsFile(name As String) As Boolean
        If Path.IsPathRooted(name) Then Return False
        For Each part As String In name.Split(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar})
            If part.Contains("..") AndAlso part.Trim().TrimEnd("."c, " "c) = "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Forwards a load configuration command to a client
    ''' </summary>
    ''' <param name="Command_Args"></param>
    Protected Sub OtherCommand_LoadConfig(Command_Args As Command_Data)
        ' Forwards the request to the first connected client whose Name equals dataArray(3); the
        ' sender is told ok once a match is found, whatever SendData returns.
        Try
            WriteDebug("Got LoadConfig request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Dim Entry As DictionaryEntry
            Dim ClientConn As ClientConnection
            Dim found As Boolean
            ' The lock on ClientTable.SyncRoot is held for the whole scan and for the sends; slots
            ' marked ReadyToRemove or not Connected are never targets.
            SyncLock ClientTable.SyncRoot
                For Each Entry In ClientTable
                    ClientConn = Entry.Value
                    If ClientConn.ReadyToRemove Then Continue For   '-- Skip client slots that are waiting for deletion
                    If Not ClientConn.Connected Then Continue For   '-- Skip client slots that are not yet not connected to anything
                    If ClientConn.Name <> Command_Args.dataArray(3) Then Continue For  '-- This is not the child we are looking for
                    found = True
                    Command_Args.dataArray(0) = ""      '-- Blank the command (we are about to go cross-domain)
                    Command_Args.dataArray(1) = ""      '-- Blank the ID number
                    ' Blanking elements 0 and 1 makes the joined text start with two pipes, which
                    ' Substring(2) removes: a|7|b|Den|f becomes ||b|Den|f and is sent as b|Den|f.
                    Dim ReconstitutedString As String = Join(Command_Args.dataArray, "|")
                    ClientConn.SendData(ReconstitutedString.Substring(2) & STX)  '-- Send the command to the client
                    ' The id is written both before and after ok, giving id|ok followed by the id.
                    Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + STX)
                    Exit For
                Next Entry
            End SyncLock

            ' No client matched, so the sender gets error in the same form, with the id on both
            ' sides.
            If Not found Then
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
            End If
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to the first connected client named in dataArray(3), rebuilt as in
    ''' OtherCommand_LoadConfig, but answers error when SendData returns False. Any exception is
    ''' swallowed with no reply or log.
    ''' </summary>
    Protected Sub OtherCommand_RestartClient(Command_Args As Command_Data)
        Try
            Dim Entry As DictionaryEntry
            Dim ClientConn As ClientConnection
            Dim found As Boolean
            SyncLock ClientTable.SyncRoot
                For Each Entry In ClientTable
                    ClientConn = Entry.Value
                    If ClientConn.ReadyToRemove Then Continue For   '-- Skip client slots that are waiting for deletion
                    If Not ClientConn.Connected Then Continue For   '-- Skip client slots that are not yet not connected to anything
                    If ClientConn.Name <> Command_Args.dataArray(3) Then Continue For  '-- This is not the child we are looking for
                    ' found is set before the send, so a failed send gets one error reply inside
                    ' the loop and none from the check after it.
                    found = True
                    Command_Args.dataArray(0) = ""      '-- Blank the command (we are about to go cross-domain)
                    Command_Args.dataArray(1) = ""      '-- Blank the ID number
                    Dim ReconstitutedString As String = Join(Command_Args.dataArray, "|")
                    WriteDebug("Restarting client " & ClientConn.Name)
                    If Not ClientConn.SendData(ReconstitutedString.Substring(2) & STX) Then '-- Send the command to the client
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
                        Exit For
                    End If
                    WriteDebug("Sending ok to client.")
                    Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + STX)
                    Exit For
                Next Entry
            End SyncLock
            If Not found Then
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Supports sending a message to a HSTouch device
    ''' </summary>
    ''' <param name="Command_Args"></param>
    Protected Sub OtherCommand_SendMessage(Command_Args As Command_Data)
        ' Element 5 names the target client, or BROADCAST for every connected client; elements 3
        ' and 4 are the two message parts.
        Try
            WriteDebug(Command_Args.dataArray(3))
            WriteDebug(Command_Args.dataArray(4))

            WriteDebug("Got SendMessage request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))
            Dim Entry As DictionaryEntry
            Dim ClientConn As ClientConnection
            Dim s As String
            Dim found As Boolean
            Dim failed As Boolean
            SyncLock ClientTable.SyncRoot
                For Each Entry In ClientTable
                    ClientConn = Entry.Value
                    If ClientConn.ReadyToRemove Then Continue For   '-- Skip client slots that are waiting for deletion
                    If Not ClientConn.Connected Then Continue For   '-- Skip client slots that are not yet not connected to anything
                    ' With BROADCAST every connected client matches; otherwise only the client
                    ' whose Name equals element 5.
                    If ClientConn.Name <> Command_Args.dataArray(5) And Command_Args.dataArray(5) <> "BROADCAST" Then Continue For  '-- This is not the child we are looking for
                    found = True

                    Command_Args.dataArray(0) = ""      '-- Blank the command (we are about to go cross-domain)
                    Command_Args.dataArray(1) = ""      '-- Blank the ID number
                    ' Clients receive BROADCAST|part3|part4| whether the message is for one client
                    ' or for all.
                    s = "BROADCAST" & "|" & Command_Args.dataArray(3) & "|" & Command_Args.dataArray(4) & "|"
                    WriteDebug("Sending message to client...")
                    ' A failed send ends the loop at once with an error reply, so in a broadcast
                    ' the remaining clients are skipped, and failed stops a second reply after the
                    ' loop.
                    If Not ClientConn.SendData(s & STX) Then '-- Send the command to the client
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
                        failed = True
                        Exit For
                    End If
                    ' A broadcast moves on to the next client and holds back its single ok until
                    ' after the loop.
                    If Command_Args.dataArray(5) = "BROADCAST" Then Continue For
                    WriteDebug("Sending ok to client.")
                    Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + STX)
                    Exit For
                Next Entry
            End SyncLock
            ' After the loop the sender gets error when no client matched, or ok for a broadcast
            ' with no failed send; the other outcomes were already answered inside the loop.
            If Not found Then
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
            ElseIf Not failed AndAlso Command_Args.dataArray(5) = "BROADCAST" Then
                WriteDebug("Sending ok to client.")
                Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + STX)
            End If

        Catch ex As Exception
            WriteDebug("ERROR: Exception in OtherCommand_SendMessage  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
        End Try
    End Sub

    ''' <summary>
    ''' Supports sending a file to a child, intended for unique interfaces mostly
    ''' </summary>
    ''' <param name="Command_Args"></param>
    Protected Sub OtherCommand_SendFile(Command_Args As Command_Data)
        ' Forwards like OtherCommand_RestartClient, except that the target name is dataArray(4)
        ' while dataArray(5) is only logged; an exception is logged and answered with error.
        Try
            WriteDebug("Got SendFile request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))
            Dim Entry As DictionaryEntry
            Dim ClientConn As ClientConnection
            Dim found As Boolean
            SyncLock ClientTable.SyncRoot
                For Each Entry In ClientTable
                    ClientConn = Entry.Value
                    If ClientConn.ReadyToRemove Then Continue For   '-- Skip client slots that are waiting for deletion
                    If Not ClientConn.Connected Then Continue For   '-- Skip client slots that are not yet not connected to anything

                    If ClientConn.Name <> Command_Args.dataArray(4) Then Continue For  '-- This is not the child we are looking for
                    found = True

                    Command_Args.dataArray(0) = ""      '-- Blank the command (we are about to go cross-domain)
                    Command_Args.dataArray(1) = ""      '-- Blank the ID number
                    ' Everything after the blanked command and id is joined again with pipes and
                    ' forwarded, as in OtherCommand_LoadConfig.
                    Dim ReconstitutedString As String = Join(Command_Args.dataArray, "|")
                    WriteDebug("Sending data to client...")
                    If Not ClientConn.SendData(ReconstitutedString.Substring(2) & STX) Then '-- Send the command to the client
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
                        Exit For
                    End If
                    WriteDebug("Sending ok to client.")
                    Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + STX)
                    Exit For
                Next Entry
            End SyncLock
            If Not found Then
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
            End If
            ' Logged on every path that does not throw, including no match and a failed send.
            WriteDebug("Done sending data to client")
        Catch ex As Exception
            WriteDebug("ERROR: Exception in OtherCommand_SendFile  : " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + STX)
        End Try
    End Sub
End Class
End Namespace

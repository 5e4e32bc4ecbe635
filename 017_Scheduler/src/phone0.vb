' Gives scripts one object for speech and voice recognition that works either through a phone line
' or through a speech host. source_line_num chooses the route for every member. When it is 0, work
' goes to the host named by the host field, through gSpeech or GetRemoteHost. Any other value
' sends work to gPhoneApp for that line number. Callers set source_line_num and host on the public
' fields before calling the methods. Apart from the three plain getters at the end, each member
' catches its own exceptions and logs them through WriteMon instead of passing them on.
Imports HomeSeerAPI

''' <summary>
''' ComClass with these three fixed GUIDs keeps the COM class, interface and events interface
''' identities the same from one build to the next, so COM clients keep binding to them.
''' </summary>
<ComClass(phone0.ClassId, phone0.InterfaceId, phone0.EventsId)> _
Public Class phone0

    Public Const ClassId As String = "436BF851-4B23-42B3-80D6-CF967DB9E125"
    Public Const InterfaceId As String = "457E7CD4-107E-4393-A8F1-486D681FB1A7"
    Public Const EventsId As String = "25573069-6CA4-451F-9178-4C78B9B77BDF"

    Public Event dummy()

    Public source_line_num As Integer
    Public LastDTMF As String
    Public host As String

    Public Sub New()
        MyBase.New()
    End Sub

    Function LastLine() As Short
        LastLine = source_line_num
    End Function

    ''' <summary>
    ''' host1 overrides the host field for this one call, and only when it is non-empty. On a phone
    ''' line both host values are ignored and the text goes to gPhoneApp for source_line_num. wait
    ''' is passed unchanged on either path.
    ''' </summary>
    Public Sub Speak( _
    ByVal txt As String, _
    Optional wait As Boolean = False, Optional ByVal host1 As String = "")
        Dim sHS3Host As String = ""
        Try
            If source_line_num = 0 Then 'not via a a phone line, make it local speech through HS

                If host1 <> "" Then
                    sHS3Host = host1
                Else
                    sHS3Host = host
                End If

                gSpeech.speakdev(100, txt, wait, sHS3Host, True, False)

            Else
                gPhoneApp.Speak(source_line_num, txt, wait)
            End If

        Catch ex As Exception
            WriteMon("Error", "In clsPhone0->Speak: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    Public Sub AddVoiceCommand( _
    ByRef cmd As String)
        Try
            If source_line_num = 0 Then
                ' When GetRemoteHost reports an invalid host, the command is dropped with no log
                ' entry. On a phone line it is dropped if gPhoneApp is Nothing.
                Dim rh As RemoteHost = GetRemoteHost(host)
                If rh.valid = True Then
                    rh.vr.AddCustomCommand(cmd)
                End If
            Else
                If Not gPhoneApp Is Nothing Then gPhoneApp.ghsp.AddVoiceCommand(source_line_num, cmd)
            End If

        Catch ex As Exception
            WriteMon("Error", "In clsPhone0->AddVoiceCommand: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub


    ''' <summary>
    ''' On the local path, reads fall back to the global gLastVoiceCommand when GetRemoteHost
    ''' returns an invalid host. The result stays an empty string if any step throws, because it is
    ''' preset before the Try.
    ''' </summary>
    Public Property LastVoiceCommand() As String
        Get
            LastVoiceCommand = ""
            Try
                If source_line_num = 0 Then
                    Dim rh As RemoteHost = GetRemoteHost(host)
                    If rh.valid = False Then
                        LastVoiceCommand = gLastVoiceCommand
                    Else
                        LastVoiceCommand = rh.vr.gLastVoiceCommand
                    End If

                Else
                    LastVoiceCommand = gPhoneApp.ghsp.GetLastVoiceCommand(source_line_num)
                End If

            Catch ex As Exception
                WriteMon("Error", "In clsPhone0->LastVoiceCommand Get: " & ex.Message, "", 0, "", 0, True)
            End Try
        End Get
        Set(value As String)
            Try
                If source_line_num = 0 Then
                    Dim rh As RemoteHost = GetRemoteHost(host)
                    If rh.valid = False Then
                        gLastVoiceCommand = value
                    Else
                        rh.vr.gLastVoiceCommand = value

                    End If
                Else
                    If Not gPhoneApp Is Nothing Then
                        ' On a phone line the new value is handed to ClearLastVoiceCommand
                        ' together with the line number rather than being stored in this object.
                        gPhoneApp.ghsp.ClearLastVoiceCommand(source_line_num, value)
                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "In clsPhone0->LastVoiceCommand Set: " & ex.Message, "", 0, "", 0, True)
            End Try

        End Set
    End Property

    Public Sub ClearAllVoiceCommands()
        Try
            If source_line_num = 0 Then
                Dim rh As RemoteHost = GetRemoteHost(host)
                If rh.valid = True Then
                    rh.vr.RemoveAllVoiceCommands()
                End If
            Else
                If Not gPhoneApp Is Nothing Then gPhoneApp.ghsp.RemoveAllVoiceCommands(source_line_num)
            End If

        Catch ex As Exception
            WriteMon("Error", "In clsPhone0->ClearAllVoiceCommands: " & ex.Message, "", 0, "", 0, True)
        End Try

    End Sub

    Public Sub StartListen()
        Try
            If source_line_num = 0 Then
                Dim rh As RemoteHost = GetRemoteHost(host)
                If rh.valid = True Then
                    ' The inner Try discards any error from the client call, so a failure to start
                    ' listening on a remote host is not logged, unlike errors raised by
                    ' GetRemoteHost itself.
                    Try
                        rh.client.StartListen()
                    Catch ex As Exception
                    End Try
                End If
            Else
                If Not gPhoneApp Is Nothing Then gPhoneApp.ghsp.StartListening(source_line_num)
            End If

        Catch ex As Exception
            WriteMon("Error", "In clsPhone0->StartListen: " & ex.Message, "", 0, "", 0, True)
        End Try

    End Sub

    Public Sub StopListen()
        Try
            If source_line_num = 0 Then
                Dim rh As RemoteHost = GetRemoteHost(host)
                If rh.valid = True Then
                    Try
                        rh.client.StopListen()
                    Catch ex As Exception
                    End Try
                End If
            Else
                If Not gPhoneApp Is Nothing Then gPhoneApp.ghsp.StopListening(source_line_num)
            End If

        Catch ex As Exception
            WriteMon("Error", "In clsPhone0->StopListen: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' SpeakSource and LastLine both return source_line_num, and SourceHost returns host, letting
    ''' callers read which route this object uses.
    ''' </summary>
    Function SpeakSource() As Short
        SpeakSource = source_line_num
    End Function
    Function SourceHost() As String
        SourceHost = host
    End Function
End Class

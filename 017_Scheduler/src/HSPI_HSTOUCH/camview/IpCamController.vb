' Opens an IP camera's multipart HTTP video stream, keeps the newest part as frame bytes, and lets
' several named clients poll for it. Each client name has a ready flag: the part handler sets
' every flag, GetImageBytes clears the caller's flag and records the read time, and ImageIsReady
' registers unknown names. StartProcessing must run before any frames arrive, and it builds the
' stream URL from the camera type given to the constructor. The pan methods alternate between a
' move command and a stop command. Streaming stops itself once no client has fetched a frame for
' over 15 seconds.
Imports System.IO
Imports System.Drawing
Imports System.Net

Namespace HSPI_HSTOUCH.camview
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
  Public Class IpCamController
    Dim _url As String
    Dim _user As String = ""
    Dim _pass As String = ""
    Dim _videoRelative As String = ""
    Dim _camtype As camtype
    ''' <summary>
    ''' True after a move command succeeded, so the next pan call in any direction sends that
    ''' direction's stop command.
    ''' </summary>
    Dim _panning As Boolean
    Dim _panningRelativeUri As String = ""
    ''' <summary>
    ''' Set only after the camera answered; the pan methods read it to decide whether to flip
    ''' _panning.
    ''' </summary>
    Dim _panSent As Boolean
    Dim _client As HttpWebRequest
    Dim _resp As WebResponse
    Dim _reader As AutomaticMultiPartReader
    Dim _currentFrame As Bitmap
    Dim _currentFrameBytes As Byte()
    Dim _image_lock As New Object
    ''' <summary>
    ''' Starts at construction time and is refreshed by each GetImageBytes; the part handler
    ''' compares against it.
    ''' </summary>
    Dim _last_image_read_time As Date = Date.Now

    Private Class cls_image_status
      Public image_ready As Boolean
    End Class

    ''' <summary>
    ''' Values are mutable status objects, so the part handler can flip them in place while
    ''' enumerating.
    ''' </summary>
    Private SLClientImageStatus As New SortedList '// client name, status object

    ''' <summary>
    ''' A client's first call registers it and returns False, so it sees True only after the next
    ''' part arrives; any exception also yields False.
    ''' </summary>
    Public Function ImageIsReady(client_name As String) As Boolean
      Try
        Dim status As cls_image_status
        SyncLock SLClientImageStatus.SyncRoot
          If SLClientImageStatus.ContainsKey(client_name) Then
            status = SLClientImageStatus(client_name)
            Return status.image_ready
          Else
            status = New cls_image_status
            status.image_ready = False
            SLClientImageStatus.Add(client_name, status)
          End If
        End SyncLock
      Catch ex As Exception

      End Try
      Return False
    End Function


    ''' <summary>
    ''' Only a registered client's flag is cleared; an unregistered caller still gets the bytes.
    ''' Returns Nothing until the first part arrives.
    ''' </summary>
    Public Function GetImageBytes(client_name As String) As Byte()
      Try
        SyncLock SLClientImageStatus.SyncRoot
          If SLClientImageStatus.ContainsKey(client_name) Then
            Dim status As cls_image_status = SLClientImageStatus(client_name)
            status.image_ready = False
            SLClientImageStatus(client_name) = status
          End If
        End SyncLock
      Catch ex As Exception

      End Try

      _last_image_read_time = Date.Now
      Return _currentFrameBytes
    End Function

    ''' <summary>
    ''' Credentials are URI-escaped into the query strings, and {0} is left for SendPanCommand to
    ''' fill. _url is concatenated directly, so it needs a trailing "/" for these relative paths to
    ''' join. For MANUAL both relative strings stay empty and _url alone is the stream address.
    ''' </summary>
    Public Sub New(url As String, username As String, password As String, CamType As camtype)
      Try
        _url = url
        _user = username
        _pass = password
        _camtype = CamType
        Select Case CamType
          Case camtype.FOSCAM_LOWDEF
            _videoRelative = "videostream.cgi?resolution=32&rate=0&user=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass)
            _panningRelativeUri = "decoder_control.cgi?command={0}&user=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass)
          Case camtype.FOSCAM_HIDEF
            _videoRelative = "cgi-bin/CGIStream.cgi?cmd=GetMJStream&usr=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass)
            _panningRelativeUri = "cgi-bin/CGIProxy.fcgi?cmd={0}&usr=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass)
          Case camtype.MANUAL

        End Select
      Catch ex As Exception
        Console.WriteLine("Error in IpCamController New: " + ex.Message)
      End Try
    End Sub
    Public Enum camtype
      FOSCAM_LOWDEF
      FOSCAM_HIDEF
      MANUAL
    End Enum
    ''' <summary>
    ''' Requests substream format 1 before the stream is opened; StartProcessing ignores the result.
    ''' </summary>
    Private Function HDEnableMotionJPEGFormat() As Boolean
      Try
        Dim request As HttpWebRequest = WebRequest.Create(_url + "cgi-bin/CGIProxy.fcgi?cmd=setSubStreamFormat&format=1" + "&usr=" + Uri.EscapeDataString(_user) + "&pwd=" + Uri.EscapeDataString(_pass))
        Dim response = request.GetResponse()
        response.Close()
        Return True
      Catch ex As Exception
        WriteDebug("Error enabling MJPEG stream on hidef camera: " + ex.Message)
      End Try
      Return False
    End Function

    Private Sub SendPanCommand(command As String)
      Try
        ' Cleared first so a failed request leaves it False and the caller keeps its panning
        ' state.
        _panSent = False
        ' For example, low-definition command "4" yields
        ' decoder_control.cgi?command=4&user=...&pwd=... appended to _url.
        Dim request As HttpWebRequest = WebRequest.Create(_url + _panningRelativeUri.Replace("{0}", command))
        Dim response = request.GetResponse()
        response.Close()
        _panSent = True
      Catch ex As Exception

      End Try

    End Sub

    Private Sub _reader_PartReady(sender As Object, e As PartReadyEventArgs)

      ' Stored before the flags are set, so a client that sees ready reads this part.
      _currentFrameBytes = e.Part

      Try
        SyncLock SLClientImageStatus.SyncRoot
          Dim SLEnumerator As IDictionaryEnumerator = SLClientImageStatus.GetEnumerator()
          While SLEnumerator.MoveNext()
            Dim kvp As DictionaryEntry = SLEnumerator.Current
            Dim status As cls_image_status = kvp.Value
            status.image_ready = True
          End While
        End SyncLock
      Catch ex As Exception

      End Try


      ' For example, if the last fetch was 16 seconds ago, the stream closes and StartProcessing
      ' is needed to resume.
      If (Date.Now - _last_image_read_time).TotalSeconds > 15 Then
        StopProcessing()
      End If
    End Sub

    Protected Sub OnImageReady()
      RaiseEvent ImageReady(Me, New ImageReadyEventArsgs() With {.Image = _currentFrame})
    End Sub

    ''' <summary>
    ''' Low-definition example: not panning sends "4"; on success _panning becomes True and the next
    ''' call sends "5" to stop.
    ''' </summary>
    Public Sub PanRight()
      Dim com As String = ""
      Select Case _camtype
        Case camtype.FOSCAM_LOWDEF
          com = If(_panning, "5", "4")
        Case camtype.FOSCAM_HIDEF
          com = If(_panning, "ptzStopRun", "ptzMoveRight")
      End Select
      SendPanCommand(com)
      If _panSent Then _panning = Not _panning
    End Sub

    Public Sub PanLeft()
      Dim com As String = ""
      Select Case _camtype
        Case camtype.FOSCAM_LOWDEF
          com = If(_panning, "7", "6")
        Case camtype.FOSCAM_HIDEF
          com = If(_panning, "ptzStopRun", "ptzMoveLeft")
      End Select
      SendPanCommand(com)
      If _panSent Then _panning = Not _panning
    End Sub

    Public Sub PanDown()
      Dim com As String = ""
      Select Case _camtype
        Case camtype.FOSCAM_LOWDEF
          com = If(_panning, "3", "2")
        Case camtype.FOSCAM_HIDEF
          com = If(_panning, "ptzStopRun", "ptzMoveDown")
      End Select
      SendPanCommand(com)
      If _panSent Then _panning = Not _panning
    End Sub

    Public Sub PanUp()
      Dim com As String = ""
      Select Case _camtype
        Case camtype.FOSCAM_LOWDEF
          com = If(_panning, "1", "0")
        Case camtype.FOSCAM_HIDEF
          com = If(_panning, "ptzStopRun", "ptzMoveUp")
      End Select
      SendPanCommand(com)
      SendPanCommand(com)
      If _panSent Then _panning = Not _panning
    End Sub

    ''' <summary>
    ''' Returns False on any failure, including an unreachable camera; the reader then raises
    ''' PartReady for each part parsed from the response.
    ''' </summary>
    Public Function StartProcessing() As Boolean
      Try
        Select Case _camtype
          Case camtype.FOSCAM_LOWDEF
            'do nothing

          Case camtype.FOSCAM_HIDEF
            HDEnableMotionJPEGFormat()
        End Select
        If _camtype = camtype.MANUAL Then
          _client = CType(WebRequest.Create(_url), HttpWebRequest)
        Else
          _client = CType(WebRequest.Create(_url + _videoRelative), HttpWebRequest)
        End If

        ' Each StartProcessing opens a fresh connection instead of reusing a pooled one.
        _client.KeepAlive = False
        _resp = _client.GetResponse()
        Dim responseStream As Stream = _resp.GetResponseStream()
        Dim stream As New MultiPartStream(responseStream, _camtype)
        _reader = New AutomaticMultiPartReader(stream)
        AddHandler _reader.PartReady, AddressOf _reader_PartReady
        _reader.StartProcessing()
      Catch ex As Exception
        Console.WriteLine("Error in StartProcessing: " + ex.Message + "->" + ex.StackTrace)
        Return False
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Each step has its own Try, so a failing reader stop still closes the response; before
    ''' StartProcessing both steps do nothing beyond a caught exception.
    ''' </summary>
    Public Sub StopProcessing()
      Try
        _reader.StopProcessing()
      Catch ex As Exception

      End Try

      Try
        If _resp IsNot Nothing Then _resp.Close()
      Catch ex As Exception

      End Try
    End Sub
    ''' <summary>
    ''' False before StartProcessing; afterwards it mirrors the reader's own _reading flag.
    ''' </summary>
    Public Function Running() As Boolean
      If _reader IsNot Nothing Then
        Return _reader._reading
      End If
      Return False
    End Function

    ''' <summary>
    ''' Raised only by OnImageReady, with the value of _currentFrame.
    ''' </summary>
    Public Event ImageReady As EventHandler(Of ImageReadyEventArsgs)

  End Class

  ''' <summary>
  ''' Carries the raw bytes of one multipart part, which become the current frame bytes.
  ''' </summary>
  Public Class PartReadyEventArgs
    Inherits EventArgs

    Public Property Part As Byte()

  End Class

  Public Class ImageReadyEventArsgs
    Inherits EventArgs

    Public Property Image As Bitmap

  End Class

End Namespace

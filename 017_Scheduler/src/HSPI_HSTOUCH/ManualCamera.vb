Option Strict Off
Option Explicit On

Imports System.IO

Namespace HSPI_HSTOUCH

    ''' <summary>
    ''' Cameras that the user entered by hand on the cameras page. Each is kept in the
    ''' "Manual Cameras" section of hspi_HSTouch.ini under keys made of a field name and the camera
    ''' name: url_ (still image), urlstream_ (MJPEG stream), urlpan{right,left,up,down}{start,stop}_,
    ''' guid_ (the camera's id) and manualmyhscam_ (offered to the cloud service).
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class ManualCamera

        Friend Const INI_FILE As String = "hspi_HSTouch.ini"
        Friend Const INI_SECTION As String = "Manual Cameras"

        <Serializable()>
        Public Class CamDescManual
            Public CamName As String = ""
            Public CamID As String = ""
            Public CamURL As String = ""
            Public CamURLStream As String = ""
            Public CamURLPanRightStart As String = ""
            Public CamURLPanRightStop As String = ""
            Public CamURLPanLeftStart As String = ""
            Public CamURLPanLeftStop As String = ""
            Public CamURLPanUpStart As String = ""
            Public CamURLPanUpStop As String = ""
            Public CamURLPanDownStart As String = ""
            Public CamURLPanDownStop As String = ""
            Public MyHSCam As Boolean

            Public Function CamHasMJPEGStream() As Boolean
                Return CamURLStream <> ""
            End Function

            ''' <summary>
            ''' One picture of the camera: from its MJPEG stream when it has one, else its still
            ''' image address (size as sent; w and h are not used).
            ''' </summary>
            Public Function GetMJPEGImage(ByVal name As String, ByVal w As Integer, ByVal h As Integer) As Byte()
                If CamHasMJPEGStream() Then Return FoscamFinder.GrabFrame(CamURLStream, "", "", camview.IpCamController.camtype.MANUAL)
                If CamURL = "" Then Return Nothing
                Return New HSTServer.MyWebDownloadFile().DownloadData(CamURL)
            End Function
        End Class

        ''' <summary>The cameras by name (sorted), values CamDescManual.</summary>
        Public CamList As SortedList = SortedList.Synchronized(New SortedList(StringComparer.OrdinalIgnoreCase))

        ''' <summary>
        ''' Reads the cameras again from the settings file. A camera exists while its url_ key is
        ''' not empty (deleting a camera empties its keys).
        ''' </summary>
        Public Sub LoadCameras()
            Dim sect As Dictionary(Of String, String) = ReadIniSection(INI_FILE, INI_SECTION)
            Dim fresh As New SortedList(StringComparer.OrdinalIgnoreCase)
            For Each kv As KeyValuePair(Of String, String) In sect
                If Not kv.Key.StartsWith("url_", StringComparison.OrdinalIgnoreCase) Then Continue For
                If kv.Value.Trim = "" Then Continue For
                Dim name As String = kv.Key.Substring(4)
                If name = "" OrElse fresh.ContainsKey(name) Then Continue For
                Dim c As New CamDescManual
                c.CamName = name
                c.CamURL = kv.Value.Trim
                c.CamURLStream = Field(sect, "urlstream_", name)
                c.CamURLPanRightStart = Field(sect, "urlpanrightstart_", name)
                c.CamURLPanRightStop = Field(sect, "urlpanrightstop_", name)
                c.CamURLPanLeftStart = Field(sect, "urlpanleftstart_", name)
                c.CamURLPanLeftStop = Field(sect, "urlpanleftstop_", name)
                c.CamURLPanUpStart = Field(sect, "urlpanupstart_", name)
                c.CamURLPanUpStop = Field(sect, "urlpanupstop_", name)
                c.CamURLPanDownStart = Field(sect, "urlpandownstart_", name)
                c.CamURLPanDownStop = Field(sect, "urlpandownstop_", name)
                c.CamID = Field(sect, "guid_", name)
                If c.CamID = "" Then
                    ' A camera without an id gets one now, so pages can name it.
                    c.CamID = Guid.NewGuid.ToString
                    SaveSettingWithFile(INI_SECTION, "guid_" & name, c.CamID, INI_FILE)
                End If
                c.MyHSCam = (Field(sect, "manualmyhscam_", name).ToLower = "true")
                fresh.Add(name, c)
            Next
            SyncLock CamList.SyncRoot
                CamList.Clear()
                For Each de As DictionaryEntry In fresh
                    CamList.Add(de.Key, de.Value)
                Next
            End SyncLock
        End Sub

        Private Shared Function Field(sect As Dictionary(Of String, String), prefix As String, name As String) As String
            Dim v As String = Nothing
            If sect.TryGetValue(prefix & name, v) AndAlso v IsNot Nothing Then Return v.Trim
            Return ""
        End Function

        Public Function GetCamera(ByVal name As String) As CamDescManual
            If name Is Nothing Then Return Nothing
            SyncLock CamList.SyncRoot
                If CamList.ContainsKey(name) Then Return CType(CamList(name), CamDescManual)
                For Each de As DictionaryEntry In CamList
                    If CType(de.Value, CamDescManual).CamID = name Then Return CType(de.Value, CamDescManual)
                Next
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>The still image address of the camera named name, "" for an unknown camera.</summary>
        Public Function GetURL(ByVal name As String) As String
            Dim c As CamDescManual = GetCamera(name)
            If c Is Nothing Then Return ""
            Return c.CamURL
        End Function

        ''' <summary>
        ''' The address that starts or stops a pan of the camera named name, "" when the camera or
        ''' that address is not set. Manual addresses are used as entered, so full has no effect.
        ''' </summary>
        Public Function GetURLPan(ByVal name As String, ByVal cmd As FoscamFinder.PanCommand, ByVal full As Boolean) As String
            Dim c As CamDescManual = GetCamera(name)
            If c Is Nothing Then Return ""
            Select Case cmd
                Case FoscamFinder.PanCommand.PAN_RIGHT_START : Return c.CamURLPanRightStart
                Case FoscamFinder.PanCommand.PAN_RIGHT_STOP : Return c.CamURLPanRightStop
                Case FoscamFinder.PanCommand.PAN_LEFT_START : Return c.CamURLPanLeftStart
                Case FoscamFinder.PanCommand.PAN_LEFT_STOP : Return c.CamURLPanLeftStop
                Case FoscamFinder.PanCommand.PAN_UP_START : Return c.CamURLPanUpStart
                Case FoscamFinder.PanCommand.PAN_UP_STOP : Return c.CamURLPanUpStop
                Case FoscamFinder.PanCommand.PAN_DOWN_START : Return c.CamURLPanDownStart
                Case FoscamFinder.PanCommand.PAN_DOWN_STOP : Return c.CamURLPanDownStop
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' The keys and values of one section of an INI file in the Config folder, read from disk
        ''' (keys without regard to case). A missing file or section gives an empty list.
        ''' </summary>
        Friend Shared Function ReadIniSection(ByVal fileName As String, ByVal section As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                Dim f As String = FixPath(gExePath & "\Config\" & fileName)
                If Not File.Exists(f) Then Return d
                Dim inSection As Boolean = False
                For Each raw As String In File.ReadAllLines(f)
                    Dim line As String = raw.Trim
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        inSection = String.Equals(line.Substring(1, line.Length - 2).Trim, section, StringComparison.OrdinalIgnoreCase)
                        Continue For
                    End If
                    If Not inSection OrElse line = "" OrElse line.StartsWith(";") Then Continue For
                    Dim i As Integer = line.IndexOf("="c)
                    If i <= 0 Then Continue For
                    d(line.Substring(0, i).Trim) = line.Substring(i + 1).Trim
                Next
            Catch ex As Exception
            End Try
            Return d
        End Function

    End Class

End Namespace

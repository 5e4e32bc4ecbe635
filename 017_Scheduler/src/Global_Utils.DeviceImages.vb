Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices.Identification

Partial Module Global_Utils

    ''' <summary>
    ''' A powerful function that retrieves the first valid IPv4 or IPv6 address bound to the current  host computer.
    ''' </summary>
    ''' <param name="ipHostInfo"></param>
    ''' <param name="AddrFamily"></param>
    ''' <returns>The first found IPv4 or IPv6 address</returns>
    ''' <remarks>If no address is found, it returns the local loopback address.</remarks>
    Function GetIPv4_6(ipHostInfo As IPHostEntry, AddrFamily As AddressFamily) As IPAddress

        ' An empty AddressList throws here, before the loop.
        Dim foundAddress As IPAddress = ipHostInfo.AddressList(0)
        Dim rv As IPAddress

        Dim i As Integer
        Dim NoExternalIPV4 As Boolean = False

        For i = 0 To UBound(ipHostInfo.AddressList)

            If Not ipHostInfo.AddressList(i) Is Nothing Then

                If ipHostInfo.AddressList(i).AddressFamily = AddrFamily Then
                    If (gDebug And 512) <> 0 Then
                        fDEBUG_SERVER("Found IP Address: " & ipHostInfo.AddressList(i).ToString)
                    End If

                    If AddrFamily = AddressFamily.InterNetwork Then
                        If Not IPV4AppearsValid(ipHostInfo.AddressList(i).ToString) Then Continue For
                        foundAddress = ipHostInfo.AddressList(i)
                        ' NoExternalIPV4 True means an address was accepted, and
                        ' the check after the loop depends on it.
                        NoExternalIPV4 = True
                        Exit For
                    Else
                        foundAddress = ipHostInfo.AddressList(i)
                        NoExternalIPV4 = True
                        Exit For
                    End If
                Else
                    If (gDebug And 512) <> 0 Then
                        fDEBUG_SERVER("Found IP Address (Out of Family): " & ipHostInfo.AddressList(i).ToString)
                    End If
                End If

            End If

        Next ' i

        ' For IPv4 and IPv6, when no address was accepted, the loopback of that family is
        ' returned instead of AddressList(0). For any other family with no match, foundAddress
        ' is still AddressList(0), whatever its family.
        If AddrFamily = AddressFamily.InterNetwork And Not NoExternalIPV4 Then
            rv = System.Net.IPAddress.Loopback
        ElseIf AddrFamily = AddressFamily.InterNetworkV6 And Not NoExternalIPV4 Then
            rv = System.Net.IPAddress.IPv6Loopback
        Else
            rv = foundAddress
        End If

        Return rv

    End Function

    ''' <summary>
    ''' ' Checks to see if an IPv4 address (as string) appears to be an external routable one.
    ''' </summary>
    ''' <param name="IPA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IPV4AppearsValid(ByVal IPA As String) As Boolean

        If String.IsNullOrEmpty(IPA) Then Return False
        If Not IPA.Contains(".") Then Return False
        If IPA = "0.0.0.0" Then Return False
        If IPA = "127.0.0.0" Then Return False
        If IPA = "127.0.0.1" Then Return False

        Dim vIPA() As String = Split(IPA, ".")
        ' Fewer than four parts is rejected; extra parts are not checked.
        If vIPA.Length < 4 Then Return False

        'we dont want anything starting with 0
        If vIPA(0).Trim = "0" Then Return False
        'we dont want anything starting with 255
        If vIPA(0).Trim = "255" Then Return False

        'first check for class A private network range (10.x.x.x)
        If vIPA(0).Trim = "10" Then Return True

        'Next check for the class b private network range (172.16.x.x - 172.31.x.x)
        Dim NTest As Integer
        If vIPA(0).Trim = "172" Then
            ' Val turns a non-numeric octet into 0, so such an address is not taken as private and
            ' falls through to the checks below.
            NTest = Convert.ToInt32(Val(vIPA(1).Trim))
            If NTest >= 16 And NTest <= 31 Then Return True
        End If

        'Next check for the class c private network range (192.168.x.x)
        If vIPA(0).Trim = "192" AndAlso vIPA(1).Trim = "168" Then Return True

        'if none of the four conditions above met then usually 
        NTest = Convert.ToInt32(Val(vIPA(0).Trim))
        If NTest >= 224 And NTest < 254 Then Return False

        ' Every address whose first octet is 169 is rejected, not only 169.254.x.x.
        If NTest = 169 Then Return False

        Return True

    End Function

    Function NetMask2IPPrefix(SubnetMask As String) As Integer

        Try

            Dim AddrNetMask As System.Net.IPAddress = Nothing
            Dim SubnetPrefix As Integer = 0

            If IsNothing(SubnetMask) Then Return 0

            ' A null or unparsable mask gives 0. An exception below also gives 0, because the
            ' Catch falls through to the Integer default. An IPv6 mask has 16 bytes and can count
            ' up to 128.
            If System.Net.IPAddress.TryParse(SubnetMask, AddrNetMask) = False Then Return 0

            Dim subnetBA As New BitArray(AddrNetMask.GetAddressBytes())

            For bytectr As Integer = 0 To AddrNetMask.GetAddressBytes.Length - 1
                For bitctr As Integer = (bytectr * 8) + 7 To bytectr * 8 Step -1

                    If subnetBA(bitctr) Then
                        SubnetPrefix += 1
                    Else
                        Return SubnetPrefix
                    End If

                Next
            Next

            Return SubnetPrefix

        Catch ex As Exception
            WriteMon("Error", "In NetMask2IPPrefix: " & ex.Message & " Line: " & Erl.ToString)
        End Try

    End Function

    Function GetAdapterSubnetPrefix(sIPAddress As String, oAdapterInfo As AdapterInfo) As Integer

        Try

            Dim AdapterNumber As Integer
            Dim SubnetNumber As Integer

            For AdapterNumber = 0 To oAdapterInfo.Count - 1
                For SubnetNumber = 0 To oAdapterInfo.IPAddresses(AdapterNumber).Length - 1
                    If sIPAddress = oAdapterInfo.IPAddresses(AdapterNumber)(SubnetNumber) Then
                        ' An empty mask is skipped and the search goes on.
                        If Len(oAdapterInfo.SubnetMasks(AdapterNumber)(SubnetNumber)) > 0 Then
                            Return NetMask2IPPrefix(oAdapterInfo.SubnetMasks(AdapterNumber)(SubnetNumber))
                        End If
                    End If
                Next
            Next

            ' 100 is returned when no adapter address equals sIPAddress with a non-empty mask. An
            ' exception returns 0.
            Return 100

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns a string like 1.64G, -1.28M, 1.2K, or 2000K, etc... depending on the number of decimal digits of the input number. 
    ''' </summary>
    ''' <param name="NumInput"></param>
    ''' <param name="With2Decimal"></param>
    ''' <param name="WithUnitSpace"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MakeKMG(NumInput As Object, Optional With2Decimal As Boolean = False, Optional WithUnitSpace As Boolean = True) As String
        Dim InNum As Long = 0
        Dim LengthOfInput As Integer = 0

        Dim SpaceG As String = " G"
        Dim SpaceM As String = " M"
        Dim SpaceK As String = " K"

        If Not WithUnitSpace Then
            SpaceG = "G"
            SpaceM = "M"
            SpaceK = "K"
        End If

        Try
            ' Convert.ToInt64 rounds fractional input. Input that cannot convert is logged and the
            ' function returns "".
            InNum = Convert.ToInt64(NumInput)
            ' The length counts decimal digits, but the divisors are powers of 1024, and a minus
            ' sign counts as a digit. 1,500,000 has 7 digits and gives 1500000 / 1048576 = 1.43,
            ' so "1 M" or "1.43 M". 1000 gives "1 K" or "0.98 K", and -123 has length 4 and gives
            ' a K value.
            LengthOfInput = Len(InNum.ToString)

            If LengthOfInput >= 10 Then
                If With2Decimal Then Return Format(CDbl(InNum / 1024 ^ 3), "#,###,##0.00") & SpaceG
                ' Storing the Double quotient back into the Long rounds it, with halves going to
                ' the even number.
                InNum = (InNum / 1024 ^ 3)
                Return Format(InNum, "#,###,##0") & SpaceG
            End If

            If LengthOfInput >= 7 Then
                If With2Decimal Then Return Format(CDbl(InNum / 1024 ^ 2), "#,###,##0.00") & SpaceM
                InNum = (InNum / 1024 ^ 2)
                Return Format(InNum, "#,###,##0") & SpaceM
            End If

            If LengthOfInput >= 4 Then
                If With2Decimal Then Return Format(CDbl(InNum / 1024), "#,###,##0.00") & SpaceK
                InNum = (InNum / 1024)
                Return Format(InNum, "#,###,##0") & SpaceK
            End If

            If With2Decimal Then Return Format(InNum, "#,###,##0.00")
            Return Format(InNum, "#,###,##0")

        Catch ex As Exception

            WriteMon("Error", "Error in MakeKMB: " & ex.Message)
        End Try

        Return ""
    End Function


    ''' <summary>
    '''     Merges 2 byte arrays
    ''' </summary>
    ''' <param name="buffer">ByVal</param>
    ''' <param name="buffer_to_add">data containing the returned result</param>
    ''' <param name="count"></param>
    ''' <returns>byte array</returns>
    Public Function MergeByteBuffers(ByVal buffer As Byte(), buffer_to_add As Byte(), count As Integer) As Byte()

        ' The upper bound buffer.Length + count - 1 makes the result buffer.Length + count bytes
        ' long. Only the first count bytes of buffer_to_add are used, and a count larger than its
        ' length throws. A count of 0 returns a copy of buffer.
        Dim rbuffer((buffer.Length + (count - 1))) As Byte

        Array.Copy(buffer, rbuffer, buffer.Length)
        Array.Copy(buffer_to_add, 0, rbuffer, buffer.Length, count)

        Return rbuffer

    End Function

    ''' <summary>
    '''     Converts a string to a byte array
    ''' </summary>
    ''' <param name="inString"></param>
    ''' <returns></returns>
    Public Function StringToBytes(inString As String) As Byte()

        Return System.Text.Encoding.UTF8.GetBytes(inString)

    End Function

    Public Function GetMyWANIP() As String
        ' Free registrations never make the network request.
        If IsThisFreeRegistration() Then Return "127.0.0.1"

        Try
            Dim WebClient = New WebClient With {
                .Proxy = Nothing
            }
            Dim rawIp As String = WebClient.DownloadString(GetConfigSetting("AutoHome", "Settings", "gCheckIPServer", "http://checkip.provider.example:8245").Trim)
            ' This takes the first dotted-quad text in the response; octet values are not
            ' range-checked.
            Dim MyIP As Match = Regex.Match(rawIp, "[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If MyIP.Success Then Return MyIP.Result("$0")

            ' The second service is asked only when the first answer holds no dotted quad. An
            ' exception from the first request returns "" without trying it.
            rawIp = WebClient.DownloadString(GetConfigSetting("AutoHome", "Settings", "gCheckIPServer2", "http://checkip.dyndns.org:8245").Trim)
            MyIP = Regex.Match(rawIp, "[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If MyIP.Success Then Return MyIP.Result("$0")

            Return ""

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    '''     Find Current Process information (like for VistaCPU stats program)
    ''' </summary>
    ''' <param name="Mem"></param>
    ''' <param name="VMem"></param>
    ''' <param name="VMemAlloc"></param>
    ''' <param name="Modules"></param>
    ''' <param name="Threads"></param>
    Public Sub GetPIDInfo(ByRef Mem As Long, ByRef VMem As Long, ByRef VMemAlloc As Long, ByRef Modules As Integer, ByRef Threads As Integer)

        Dim myCurrentProcess As Process = Process.GetCurrentProcess

        ' On an exception, outputs already assigned keep their new values and the rest are left
        ' unchanged.
        Try
            Mem = myCurrentProcess.WorkingSet64

            VMem = myCurrentProcess.VirtualMemorySize64

            VMemAlloc = myCurrentProcess.VirtualMemorySize64

            Modules = myCurrentProcess.Modules.Count

            Threads = myCurrentProcess.Threads.Count

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns true if string is Null, Empty or only Whitespace
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    Function StringIsNullOrEmpty(ByRef s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return True
        ' Trim removes the whitespace, so "   " returns True.
        Return String.IsNullOrEmpty(s.Trim)
    End Function


    ''' <summary>
    '''     This function provides the priority Label for the Log
    ''' </summary>
    ''' <param name="Pri"></param>
    ''' <returns></returns>
    Friend Function GetPriorityLabel(Pri As Integer) As String
        ' See RFC5424 page 10 for additional info.
        Select Case Pri
            Case < 0 : Return Pri.ToString ' <--- if user put in unknown value for hex display...we will show it.
            Case 0 : Return "" ' <--- Emergency (0) <--- RFC5424 is 0 based whereas we start at 1 for CRITICAL
            Case 1 : Return "Critical" ' 1 <--- But we start here on out
            Case 2 : Return "Severe" ' 2
            Case 3 To 4 : Return "Severe " & Pri.ToString ' 3 and 4
            Case 5 : Return "Error" ' 5
            Case 6 To 7 : Return "Error " & Pri.ToString ' 6 and 7
            Case 8 : Return "Warning" ' 8
            Case 9 To 10 : Return "Warning " & Pri.ToString ' 9 and 10
            Case 11 : Return "Information" ' 11
            Case 12 To 15 : Return "Information " & Pri.ToString ' 12 through 15
            Case Else : Return Pri.ToString ' above 15 log to the debug level...we will show it.
        End Select
    End Function

    ''' <summary>
    ''' Returns the current moment as a string to prefix error messages to help find them in the Log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ThreadDate() As String
        ' The month abbreviation follows the current culture, and ffff gives four
        ' fractional-second digits.
        Return DateTime.Now.ToString("dd-MMM-yyyy HH:mm:ss.ffff")
    End Function


    ''' <summary>
    ''' Reads a complete file
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <returns></returns>
    Function ReadAllText(ByVal fname As String) As String
        Dim stData As String

        Try
            Dim ReadMyFile As StreamReader
            ReadMyFile = New StreamReader(FixPath(fname))
            stData = ReadMyFile.ReadToEnd()
            ReadMyFile.Close()
            Return stData
        Catch ex As Exception
            WriteMon("Error", "In ReadAllText: " & ex.Message)
            ' A failed read is logged and returns "", the same result as an empty file.
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Writes data to a file, only appends if flag is used.
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <param name="stData"></param>
    ''' <param name="append"></param>
    Sub WriteAllText(fname As String, stData As String, append As Boolean)

        Try

            Dim LogWrite As StreamWriter
            ' append False overwrites an existing file. In both modes a missing file is created.
            LogWrite = New StreamWriter(FixPath(fname), append)
            LogWrite.Write(stData)
            LogWrite.Close()

        Catch ex As Exception
            WriteMon("Error", "In WriteAllText: " & ex.Message & " File: " & fname)
        End Try

    End Sub


    ''' <summary>
    '''     Removes unicode problems and erratic "\\\" and "/\" and converts all to "\"
    ''' </summary>
    ''' <param name="fpath"></param>
    ''' <returns></returns>
    Function FixPath(ByVal fpath As String) As String
        fpath = fpath.Replace("/", "\")
        ' Replace runs once and does not overlap, so "\\\\" becomes "\\" and "\\\" also becomes
        ' "\\". A UNC path keeps its leading "\\". A null path throws at the
        ' first Replace.
        Dim isUnc As Boolean = fpath.StartsWith("\\")
        fpath = fpath.Replace("\\", "\")
        If isUnc Then fpath = "\" & fpath
        fpath = fpath.Replace("\/", "\")
        fpath = fpath.Replace("/\", "\")
        Return fpath
    End Function

    ''' <summary>
    ''' Overload ... file exists - to make sure that we do FixPath automatically
    ''' </summary>
    ''' <param name="fpath"></param>
    ''' <returns></returns>
    Function FileExists(fpath As String) As Boolean

        If File.Exists(FixPath(fpath)) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    '''     Takes some image data and generates a smaller (resized) image data
    ''' </summary>
    ''' <param name="image_data">big image data</param>
    ''' <param name="new_width">new width we want</param>
    ''' <param name="new_height">new height we want</param>
    ''' <param name="pathToSaveFile">the path we want to save the file</param>
    ''' <returns>True if the small (resized) image was saved</returns>
    Public Function ResizeImage([image_data] As Byte(), new_width As Integer, new_height As Integer, pathToSaveFile As String) As Boolean

        ' convert to bitmap (in memory)
        Try
            Dim ms As MemoryStream = New MemoryStream(image_data, 0, image_data.Length)
            Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True)

            ' create smaller image 
            Dim small_bm As System.Drawing.Bitmap = New System.Drawing.Bitmap(img, new_width, new_height)

            ' save it
            Dim ms2 As MemoryStream = New MemoryStream

            ' Only ".jpg" and ".gif" are matched, case-insensitively. Any other extension, ".jpeg"
            ' included, gets PNG data under the given name.
            If Path.GetExtension(pathToSaveFile).ToLower = ".jpg" Then
                small_bm.Save(ms2, System.Drawing.Imaging.ImageFormat.Jpeg)
            ElseIf Path.GetExtension(pathToSaveFile).ToLower = ".gif" Then
                small_bm.Save(ms2, System.Drawing.Imaging.ImageFormat.Gif)
            Else
                small_bm.Save(ms2, System.Drawing.Imaging.ImageFormat.Png)
            End If

            File.WriteAllBytes(pathToSaveFile, ms2.ToArray)

            ms2.Close()
            small_bm.Dispose()
            img.Dispose()
            ms.Close()

            Return True
        Catch ex As Exception
            WriteMon("Error", "Resizing image: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Based on the device class, this function returns the path for both the large and the small.
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="path_large"></param>
    ''' <param name="path_small"></param>
    ''' <remarks></remarks>
    Public Sub GetDeviceImagePathsForHTML(ByRef dv As Classes.DeviceClass, ByRef path_large As String, ByRef path_small As String)
        Dim local_large As String = ""
        Dim local_small As String = ""
        Dim i As Integer

        Try
            ' This downloads an http large image but does not force a new thumbnail.
            GetDeviceImagePaths(dv, local_large, local_small, True, False)
            If File.Exists(local_large) Then
                ' The search is case-sensitive, and the path from the first "images" onward is the
                ' web-relative form. path_large and path_small keep their incoming values when a
                ' file is missing.
                i = local_large.IndexOf("images")
                If i >= 0 Then
                    path_large = local_large.Substring(i)
                End If
            End If
            If File.Exists(local_small) Then
                i = local_small.IndexOf("images")
                If i >= 0 Then
                    path_small = local_small.Substring(i)
                End If
            End If
        Catch
        End Try
    End Sub

    Public Sub CheckSmallDeviceImage(ByRef dv As Classes.DeviceClass)
        Dim SmallImage As String = FixPath(gExePath & "\html\" & dv.HSImage)
        Dim LargeImage As String = FixPath(gExePath & "\html\" & dv.HSImageLarge)
        If Not File.Exists(SmallImage) Then
            ' LargeImage and SmallImage are passed ByRef and overwritten. Nothing is downloaded,
            ' and the small thumbnail is built again.
            GetDeviceImagePaths(dv, LargeImage, SmallImage, False, True)
        End If
    End Sub


    Public Sub GetDeviceImagePaths(ByRef dv As Classes.DeviceClass, ByRef localLarge As String, ByRef localSmall As String, ByVal download As Boolean, ByVal force_create_small As Boolean)

        ' if we have to download, then download the files to their correct locations
        Dim filename As String
        Dim small_image_path As String = ""
        Dim local_image_path As String = ""
        Dim ext As String = ""

        Try
            ' And evaluates both sides, so a null HSImageLarge throws here and the outer catch
            ' ends the sub.
            If dv.HSImageLarge.StartsWith("http") And download Then

                ' download it
                filename = Path.GetFileName(dv.HSImageLarge)
                local_image_path = FixPath(gExePath & "\html\images\Devices\" & filename)
                DownloadDeviceImage(dv, dv.HSImageLarge, local_image_path, True)

                ' also check to see if it was an animated gif..if so, we saved the first frame
                dv.HSImageLarge = "images/Devices/" & filename
                ext = System.IO.Path.GetExtension(local_image_path)
                dv.HSImage = "images/devices/" & filename
                dv.HSImage = dv.HSImage.Replace(ext, "_small" & ext)

            End If

            ' if we don't have a large image then use the default graphic
            If dv.HSImageLarge = "" Then
                ' An empty large image falls back to the small one. Only when both are empty do
                ' both get the default graphic.
                dv.HSImageLarge = dv.HSImage
                If dv.HSImageLarge = "" And dv.HSImage = "" Then
                    dv.HSImageLarge = FixPath("images\Devices\Image-Not-Selected.png")
                    dv.HSImage = FixPath("images\Devices\Image-Not-Selected_small.png")
                End If
            End If

            ' create the full local path
            localLarge = FixPath(gExePath & "\html\" & dv.HSImageLarge)
            localSmall = FixPath(gExePath & "\html\" & dv.HSImage)

            ' check if our small image exists
            If Not (File.Exists(localSmall)) Or dv.HSImage.Contains("Image-Not-Selected") Then

                localSmall = localLarge

                ext = System.IO.Path.GetExtension(localSmall)

                'check if we have a large image
                Try

                    ' With no extension, Replace with an empty search string throws
                    ' ArgumentException, and the catch leaves localSmall equal to localLarge.
                    ' Otherwise every occurrence of the extension text is replaced, so lamp.png
                    ' becomes lamp_small.png.
                    localSmall = localLarge.Replace(ext, "_small" & ext)

                Catch ex As Exception
                End Try

                If Not (File.Exists(localSmall)) Then

                    ' if a small version of this file doesn't exist then make one
                    Try
                        If force_create_small Then
                            ' HSImage is rewritten to the web-relative form with forward slashes,
                            ' and only when forcing.
                            dv.HSImage = localSmall.Substring(localSmall.IndexOf("images")).Replace("\", "/")
                        End If
                    Catch ex As Exception
                    End Try

                End If

            End If

            ' Force create a small version of this image
            If force_create_small Then
                ' Deleting an existing small file here makes the block below build it again from
                ' the large image.
                If File.Exists(localSmall) Then File.Delete(localSmall)
            End If

            ' if we need to create a small version of the large image then
            If Not (File.Exists(localSmall)) And File.Exists(localLarge) And force_create_small Then
                Try

                    ' if it is a web address, then try to download it
                    If dv.HSImage.ToLower.StartsWith("http") And download Then

                        DownloadDeviceImage(dv, dv.HSImage, localSmall, False)

                    Else

                        ' make small version

                        ' get the image 
                        Dim image_data As Byte() = File.ReadAllBytes(localLarge)
                        Dim w As Integer = 0
                        Dim h As Integer = 0

                        ' convert to bitmap (in memory)
                        Try
                            Dim ms As MemoryStream = New MemoryStream(image_data, 0, image_data.Length)
                            Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True)
                            w = img.Width
                            h = img.Height

                            ms.Close()

                        Catch ex As Exception

                        End Try

                        ' w and h stay 0 when the bytes could not be decoded, which skips the
                        ' resize.
                        If Not (w = 0 Or h = 0) Then

                            Dim ratio As Double

                            ' ..if OK then make it small
                            If w > h Then
                                ' The longer side becomes 64 and the other keeps the aspect:
                                ' 640x480 gives ratio 1.333 and a 64x48 thumbnail. A square image
                                ' takes the Else branch and becomes 64x64. A 1000x5 image rounds
                                ' its short side to CInt(0.32) = 0, the Bitmap constructor throws,
                                ' and ResizeImage returns False.
                                ratio = (w / h)
                                ResizeImage(image_data, 64, CInt(64 / ratio), localSmall)
                            Else
                                ratio = (h / w)
                                ResizeImage(image_data, CInt(64 / ratio), 64, localSmall)
                            End If

                        End If

                    End If

                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the device image or if createSmall = True then generates a local copy of the image resized to 64x64
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <param name="fpath"></param>
    ''' <param name="localpath"></param>
    ''' <param name="createSmall"></param>
    ''' <remarks></remarks>
    Private Sub DownloadDeviceImage(ByRef dv As Classes.DeviceClass, ByVal fpath As String, ByVal localpath As String, ByVal createSmall As Boolean)

        If fpath.ToLower.StartsWith("http") Then

            Dim m As MyWebDownloadFile = New MyWebDownloadFile

            m.DownloadData(fpath)

            ' There is no timeout. The loop ends only when busy turns False, checking every
            ' millisecond.
            Do
                If m.busy = False Then
                    ' A finished download with no data writes nothing. A failed write is logged
                    ' and the loop still ends.
                    If m.data Is Nothing Then Exit Do

                    Try
                        File.WriteAllBytes(localpath, m.data)
                    Catch ex As Exception
                        WriteMon("Error", "Saving device image: " & ex.Message)
                    End Try

                    Exit Do
                Else
                    System.Threading.Thread.Sleep(1)
                End If
            Loop

        End If

        If createSmall = True Then

            Dim SmallImagePath As String = ""

            Dim ext As String

            If File.Exists(localpath) Then

                ext = Path.GetExtension(localpath)

                ' A path without an extension gets "_small" appended instead.
                If ext = "" Then
                    SmallImagePath = localpath & "_small"
                Else
                    SmallImagePath = localpath.Replace(ext, "_small" & ext)
                End If

                If Not (File.Exists(SmallImagePath)) Then

                    ' if a small version of this file doesn't exist then make one
                    ' make it small
                    Try

                        ' get the image 
                        Dim image_data As Byte() = File.ReadAllBytes(localpath)
                        Dim w As Integer = 0
                        Dim h As Integer = 0

                        ' convert to bitmap (in memory)
                        Try
                            Dim ms As MemoryStream = New MemoryStream(image_data, 0, image_data.Length)
                            Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True)
                            w = img.Width
                            h = img.Height

                            ms.Close()

                        Catch ex As Exception

                        End Try

                        If Not (w = 0 Or h = 0) Then

                            Dim ratio As Double

                            ' ..if OK then make it small
                            If w > h Then
                                ratio = (w / h)
                                ResizeImage(image_data, 64, CInt(64 / ratio), SmallImagePath)
                            Else
                                ratio = (h / w)
                                ResizeImage(image_data, CInt(64 / ratio), 64, SmallImagePath)
                            End If

                        End If

                    Catch ex As Exception

                    End Try

                End If
            End If
        End If

    End Sub

    ''' <summary>
    '''     Build the HTML address we will be using
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Returns scheme + hostname for href</remarks>
    Friend Function BuildBaseURL() As String
        ' http://host:port
        Dim SERVER_NAME As String = ""
        Dim PortExt As String = ""
        Dim S2 As String = ""

        Try
            S2 = gHostIP
        Catch
            S2 = ""
        End Try

        Try
            If gServerAddressBind = "(No Binding)" Or gServerAddressBind = "" Then
                SERVER_NAME = "0.0.0.0"
            Else
                SERVER_NAME = gServerAddressBind
            End If

            PortExt = ""

            If gWebSvrPort <> 80 Then
                PortExt = ":" & Convert.ToString(gWebSvrPort)
            End If

            If SERVER_NAME = "0.0.0.0" Then
                ' "(No Binding)" or an empty binding uses the host IP. A host IP without a dot,
                ' such as an IPv6 one, falls back to localhost.
                If String.IsNullOrEmpty(S2) = True OrElse S2.Contains(".") = False Then
                    Return "http://localhost" & PortExt
                Else
                    Return "http://" & S2.Trim & PortExt
                End If
            Else
                Return "http://" & SERVER_NAME & PortExt
            End If
        Catch
        End Try

        ' The literal "Error" is returned only when an exception was caught above.
        Return "Error"

    End Function

    ''' <summary>
    ''' Zip a folder / Zip a file
    ''' </summary>
    ''' <param name="WhatToZip"></param>
    ''' <param name="zipFileName"></param>
    ''' <param name="level"></param>
    ''' <param name="pass"></param>
    ''' <param name="RemoveBase"></param>
    ''' <param name="Flatten"></param>
    ''' <returns></returns>
    Friend Function ZipExReal(ByVal WhatToZip As String, ByVal zipFileName As String, ByVal level As Short, ByVal pass As String, ByVal RemoveBase As Boolean, ByVal Flatten As Boolean) As String

        Dim myZipper As New clsZipAction

        myZipper.ToZip = WhatToZip
        myZipper.ZipFileName = zipFileName
        myZipper.Level = level
        myZipper.Pass = pass
        myZipper.RemoveBase = RemoveBase
        myZipper.Flatten = Flatten
        myZipper.Start_ZipFile()


        Dim ZipThread As System.Threading.Thread = myZipper.ThreadObject
        Dim ZipStartTime As Date = Date.Now
        ' This waits at most about five minutes. Leaving the loop does not stop the zip thread.
        While (True)
            If ZipThread Is Nothing Then Exit While
            If ZipThread.IsAlive = False Then Exit While
            If myZipper.Finished = True Then Exit While
            If Now.Subtract(ZipStartTime).TotalMinutes > 4.999 Then Exit While
            wait(1)
        End While

        Dim ZE As String = myZipper.ZipError
        If ZE Is Nothing Then ZE = ""

        ' A thread that ended or timed out without setting Finished gets a generic error when none
        ' was reported. An empty return means success.
        If myZipper.Finished = False Then
            If String.IsNullOrEmpty(ZE.Trim()) Then ZE = "Error, Zip done without Finished flag set - outcome unknown."
        End If

        Return ZE

    End Function

    ''' <summary>
    '''  2.4.1 Release - Calling for UnZipEx (Uses threads) and has safety
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="destination"></param>
    ''' <param name="IgnoreZipDirs"></param>
    ''' <param name="OverWrite"></param>
    ''' <returns></returns>
    Friend Function UnZipExReal(ByVal filename As String, ByVal destination As String, ByVal IgnoreZipDirs As Boolean, ByVal OverWrite As Boolean, ByVal password As String) As String
        Dim myUnZipper As New clsZipAction

        myUnZipper.Filename = filename
        myUnZipper.Destination = destination
        myUnZipper.IgnoreZipDirs = IgnoreZipDirs
        myUnZipper.OverWrite = OverWrite
        myUnZipper.Password = password

        myUnZipper.Start_UnZipFile()

        Dim UnZipThread As System.Threading.Thread = myUnZipper.ThreadObject
        Dim UnZipStartTime As Date = Date.Now
        ' The loop is left when the thread is missing, has ended, Finished is set, or about ten minutes pass.
        While (True)
            If UnZipThread Is Nothing Then Exit While
            If UnZipThread.IsAlive = False Then Exit While
            If myUnZipper.Finished = True Then Exit While

            If (UnZipThread.ThreadState = System.Threading.ThreadState.Running Or
                UnZipThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin Or
                myUnZipper.Finished = False) And
                System.Math.Abs(DateDiff(DateInterval.Minute, UnZipStartTime, Now)) <= 10 Then
                ' DoEvents keeps the Windows Forms message queue running while waiting, and the
                ' loop sleeps briefly between checks.
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
            Else
                Exit While
            End If
        End While

        Dim UZE As String = myUnZipper.ZipError
        If UZE Is Nothing Then UZE = ""

        If myUnZipper.Finished = False Then
            If String.IsNullOrEmpty(UZE.Trim()) Then UZE = "Error, UnZip done without Finished flag set - outcome unknown."
        End If

        Return UZE

    End Function

    ''' <summary>
    ''' Returns the watts value for a device reference
    ''' </summary>
    ''' <param name="ref"></param>
    ''' <returns></returns>
    Public Function EnergyGetWattsByRef(ref As Integer) As Double
        Dim dv As Classes.DeviceClass = GetDeviceByRef(ref)
        If dv Is Nothing Then Return 0

        ' A child with associations must have exactly one, its root, whose features are summed.
        ' Zero or several associations return 0.
        If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
            If dv.HSAssociatedDevices IsNot Nothing Then
                If dv.HSAssociatedDevices.Length <> 1 Then Return 0
                dv = GetDeviceByRef(dv.HSAssociatedDevices(0))
                If dv Is Nothing Then Return 0
                Return EnergyGetTotalValueForRoot(dv, EEnergyFeatureSubType.Watts)
            End If

            ' A child without associations counts only its own value, and only if its modern type
            ' is 256 with SubType 1.
            Dim ti As TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
            If ti.Type <> 256 OrElse ti.SubType <> 1 Then Return 0
            Return dv.HSdevValue
        End If

        ' Roots and standalone devices sum their own child features of the Watts subtype.
        Return EnergyGetTotalValueForRoot(dv, EEnergyFeatureSubType.Watts)
    End Function

    ''' <summary>
    ''' Sums the values of the energy features of a root device that have the given subtype
    ''' </summary>
    ''' <param name="dvroot"></param>
    ''' <param name="subtype"></param>
    ''' <returns></returns>
    Private Function EnergyGetTotalValueForRoot(dvroot As Classes.DeviceClass, subtype As EEnergyFeatureSubType) As Double
        Dim total As Double = 0

        If dvroot IsNot Nothing AndAlso dvroot.HSAssociatedDevices IsNot Nothing Then
            ' Missing children are skipped. A null root or no associations gives 0.
            For i As Integer = 0 To dvroot.HSAssociatedDevices.Length - 1
                Dim dvChild As Classes.DeviceClass = GetDeviceByRef(dvroot.HSAssociatedDevices(i))
                If dvChild IsNot Nothing Then
                    Dim ti As TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dvChild.HSDeviceType)
                    If ti.Type = 256 AndAlso ti.SubType = CInt(subtype) Then
                        total += dvChild.HSdevValue
                    End If
                End If
            Next
        End If

        Return total
    End Function

End Module

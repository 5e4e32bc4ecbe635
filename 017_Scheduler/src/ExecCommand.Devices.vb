''' <summary>
''' The helpers of the executive that work on a device by its house and unit code (the X10 address,
''' DeviceClass.hc and dc, found with Global_Utils.GetDV): its value, whether an interface serves it,
''' whether it may be logged, and the X10 transmit event.
''' </summary>
Partial Public Module ExecCommand

    ''' <summary>
    ''' The value of the device at this address, -1 when there is none.
    ''' </summary>
    Private Function GetDeviceValue(ByVal housecode As String, ByVal devicecode As String) As Double
        Dim dv As Classes.DeviceClass = GetDV(housecode, devicecode)
        If dv Is Nothing Then Return -1
        Return dv.HSdevValue
    End Function

    ''' <summary>
    ''' True for a house code that is not an X10 one (A-P): such addresses belong to an interface.
    ''' </summary>
    Private Function DeviceIsIO(ByVal housecode As String) As Boolean
        Dim hc As String = If(housecode, "").Trim.ToUpper
        If hc.Length <> 1 Then Return hc <> ""
        Return hc(0) < "A"c OrElse hc(0) > "P"c
    End Function

    ''' <summary>
    ''' True when no interface serves the device at this address (or there is no such device), so
    ''' nothing is sent.
    ''' </summary>
    Private Function DeviceIsVirtual(ByVal housecode As String, ByVal devicecode As String) As Boolean
        Dim dv As Classes.DeviceClass = GetDV(housecode, devicecode)
        If dv Is Nothing Then Return True
        Return Global_Utils.DeviceIsVirtual(dv)
    End Function

    ''' <summary>
    ''' Whether a control of the device may be logged (not when it is flagged NO_LOG).
    ''' </summary>
    Private Function OKToLog(ByVal devicecode As String, ByVal housecode As String, ByVal ref As Integer) As Boolean
        If ref < 1 Then
            Dim dv As Classes.DeviceClass = GetDV(housecode, devicecode)
            If dv IsNot Nothing Then ref = dv.HSRef
        End If
        Return Global_Utils.OKToLog(ref)
    End Function

    ''' <summary>
    ''' Tells the event call-backs (scripts and plug-ins registered for X10 events) that a command
    ''' was sent: the address, the command and its data.
    ''' </summary>
    Private Sub SetX10TransmitEvent(ByVal devicecode As String, ByVal housecode As String, ByVal command As Integer, ByVal brightness As Integer, ByVal data1 As Integer, ByVal data2 As Integer)
        Try
            If hsiface Is Nothing Then Exit Sub
            Dim parms(5) As Object
            parms(0) = CInt(HomeSeerAPI.Enums.HSEvent.X10)
            parms(1) = If(housecode, "") & If(devicecode, "")
            parms(2) = command
            parms(3) = brightness
            parms(4) = data1
            parms(5) = data2
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.X10, parms)
        Catch ex As Exception
            WriteMon("Error", "Raising the X10 transmit event: " & ex.Message)
        End Try
    End Sub

End Module

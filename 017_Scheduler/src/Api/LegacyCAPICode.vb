Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' Builds the controls and the status of a device from its value/status pairs (VSPairs) and
''' value/graphic pairs (VGPairs), and carries a control out. The web pages, the event actions and
''' the API (hs.CAPI...) all go through it.
''' </summary>
Friend Module CAPICode

    ''' <summary>
    ''' All controls of the device. A control pair (Control or Both) of one value gives one
    ''' control. A range pair gives one control for the whole range when SingleRangeEntry is set
    ''' (its Range filled in), else one control for each whole value of the range. CCIndex is the
    ''' position in the returned list. Nothing for an unknown device.
    ''' </summary>
    Friend Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of CAPI.CAPIControl)
        Return CAPIGetAllControls(GetDeviceByRef(dvRef), SingleRangeEntry)
    End Function

    Friend Function CAPIGetAllControls(ByVal dv As DeviceClass, ByVal SingleRangeEntry As Boolean) As List(Of CAPI.CAPIControl)
        If dv Is Nothing Then Return Nothing
        Dim list As New List(Of CAPI.CAPIControl)
        Dim pairs() As VSVGPairs.VSPair = Nothing
        Try
            pairs = dv.VSPairs.GetControlPairs()
        Catch ex As Exception
            pairs = Nothing
        End Try
        If pairs Is Nothing Then Return list
        For Each p As VSVGPairs.VSPair In pairs
            If p Is Nothing Then Continue For
            If p.PairType = VSVGPairs.VSVGPairType.Range Then
                If SingleRangeEntry Then
                    Dim cc As CAPI.CAPIControl = NewControl(dv, p)
                    cc.Label = p.Status
                    cc.ControlValue = p.RangeStart
                    cc.Range = New CAPI.CAPIControl.clsValueRange
                    cc.Range.RangeStart = p.RangeStart
                    cc.Range.RangeEnd = p.RangeEnd
                    cc.Range.RangeStatusPrefix = p.RangeStatusPrefix
                    cc.Range.RangeStatusSuffix = p.RangeStatusSuffix
                    cc.Range.RangeStatusDecimals = p.RangeStatusDecimals
                    cc.Range.RangeStatusDivisor = p.RangeStatusDivisor
                    cc.CCIndex = list.Count
                    list.Add(cc)
                Else
                    Dim v As Double = p.RangeStart
                    Do While v <= p.RangeEnd
                        Dim cc As CAPI.CAPIControl = NewControl(dv, p)
                        cc.Label = p.GetPairString(v, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        cc.ControlValue = v
                        cc.CCIndex = list.Count
                        list.Add(cc)
                        v += 1
                    Loop
                End If
            Else
                Dim cc As CAPI.CAPIControl = NewControl(dv, p)
                cc.Label = p.GetPairString(p.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
                cc.ControlValue = p.Value
                cc.CCIndex = list.Count
                list.Add(cc)
            End If
        Next
        Return list
    End Function

    Private Function NewControl(ByVal dv As DeviceClass, ByVal p As VSVGPairs.VSPair) As CAPI.CAPIControl
        Dim cc As New CAPI.CAPIControl
        cc.Ref = dv.HSRef
        cc.ControlType = p.Render
        cc.ControlUse = p.ControlUse
        If p.Render_Location IsNot Nothing Then
            cc.ControlLoc_Row = p.Render_Location.Row
            cc.ControlLoc_Column = p.Render_Location.Column
            cc.ControlLoc_ColumnSpan = p.Render_Location.ColumnSpan
        End If
        Return cc
    End Function

    ''' <summary>
    ''' The control at position Index of CAPIGetAllControls(dvRef, True), or Nothing.
    ''' </summary>
    Friend Function CAPIGetControlByRefAndIndex(ByVal dvRef As Integer, ByVal Index As Integer) As CAPI.CAPIControl
        Dim list As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dvRef, True)
        If list Is Nothing OrElse Index < 0 OrElse Index >= list.Count Then Return Nothing
        Return list(Index)
    End Function

    ''' <summary>
    ''' The status of the device: the text of the status pair covering its value (the device
    ''' string when it has one, the value when no pair covers it), and the image of the graphic pair
    ''' covering the value. Nothing for an unknown device.
    ''' </summary>
    Friend Function CAPIGetStatus(ByVal dvRef As Integer) As CAPI.CAPIStatus
        Return CAPIGetStatus(GetDeviceByRef(dvRef))
    End Function

    Friend Function CAPIGetStatus(ByVal dv As DeviceClass) As CAPI.CAPIStatus
        If dv Is Nothing Then Return Nothing
        Dim st As New CAPI.CAPIStatus
        Dim value As Double = dv.HSdevValue
        st.Value = value
        Dim devString As String = dv.HSdevString
        Dim pairText As String = ""
        Try
            pairText = dv.VSPairs.GetString(value, dv.HSScaleText, dv.HSAdditionalDisplayData)
        Catch ex As Exception
            pairText = ""
        End Try
        If Not String.IsNullOrEmpty(devString) Then
            st.StatusHTML = devString
            st.Status = StripTags(devString)
            If st.Status.Trim = "" Then st.Status = pairText
        ElseIf Not String.IsNullOrEmpty(pairText) Then
            st.Status = pairText
            st.StatusHTML = pairText
        Else
            st.Status = value.ToString
            st.StatusHTML = st.Status
        End If
        Try
            st.ImageFile = dv.VGPairs.GetGraphic(value)
        Catch ex As Exception
            st.ImageFile = ""
        End Try
        If st.ImageFile Is Nothing Then st.ImageFile = ""
        Return st
    End Function

    ''' <summary>
    ''' The status of a device by reference, for the pages that ask for it by that name.
    ''' </summary>
    Friend Function CAPIGetStatus_Real(ByVal dvRef As Integer) As CAPI.CAPIStatus
        Return CAPIGetStatus(dvRef)
    End Function

    Private Function StripTags(ByVal s As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
    End Function

    ''' <summary>
    ''' Carries the control out on its device: a text box control sets the device string, every
    ''' control sets the device value (the control's value) and triggers what a value change
    ''' triggers; a Z-Wave device's control goes to its node. All_Failed when there is no control
    ''' or no such device.
    ''' </summary>
    Friend Function CAPIControlHandler(ByVal CC As CAPI.CAPIControl) As CAPI.CAPIControlResponse
        If CC Is Nothing Then Return CAPI.CAPIControlResponse.All_Failed
        Dim dv As DeviceClass = GetDeviceByRef(CC.Ref)
        If dv Is Nothing Then Return CAPI.CAPIControlResponse.All_Failed
        Try
            If CC.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_String Then
                SetDevString(dv, If(CC.ControlString, ""), True)
            End If
            ' A Z-Wave device that no interface serves goes to its node through the executive (off
            ' for 0, on for 255 or an On control, else dim to the level); ExecWork sets its value.
            If (dv.Misc And (4096UI Or 262144UI)) <> 0 AndAlso String.IsNullOrEmpty(dv.HSInterface) Then
                Dim cmd As Short = If(CC.ControlValue = 0, 3S, If(CC.ControlValue = 255 OrElse CC.ControlUse = ePairControlUse._On, 2S, 4S))
                ExecCommand.Exec(dv, dv.hc, dv.dc, cmd, If(cmd = 4S, CInt(CC.ControlValue), 0), 0, 0, False, True, 0)
                Return CAPI.CAPIControlResponse.All_Success
            End If
            SetDevValue(dv, CC.ControlValue, True)
            Return CAPI.CAPIControlResponse.All_Success
        Catch ex As Exception
            WriteMon("Error", "Carrying out control '" & CC.Label & "' on device " & CC.Ref.ToString & ": " & ex.Message)
            Return CAPI.CAPIControlResponse.All_Failed
        End Try
    End Function

End Module

' Serves HSTouch client requests that control a device through its CAPI controls and that read
' energy data (graph images, graph type lists, energy device lists and totals). Each handler
' splits the pipe-delimited parms into dataArray, works through hsiface, and answers with
' sender.SendData as the request id, a "|", the payload and a Chr(2) terminator. The FindControl,
' GetMinDimValue and GetMaxDimValue helpers each fetch the device's control list again rather than
' sharing the caller's list. List payloads put ChrW(3) between the fields of a record and ChrW(6)
' between records. Failures come back as numbered messages for device commands and as an empty
' payload for energy requests.
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Text

Imports System.Web

Imports System.IO.Compression
Imports HomeSeerAPI
Imports System.Drawing

Namespace HSPI_HSTOUCH
Partial Friend Class HSTServer

#Region "Base class and global methods"


    ''' <summary>
    ''' Expects parms as "ref|command|dimvalue". The command is either a keyword (9000, dimab, on,
    ''' off, toggleonoff) or a number. A number, or a keyword whose branch leaves handled False,
    ''' goes to the control-value match after the Select. Failures send messages numbered (1) to
    ''' (5). A success reply follows unless cmd_type is COMMAND_NOACK.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleStatus(ByVal Command_Args As Command_Data)

        'called on devices with no energy info, like lights, thermostats, etc...

        Dim dvRef As Integer
        Dim dimval As Integer
        Dim hsstatus As String
        Dim handled As Boolean
        Dim found As Boolean

        Dim ee As Exception

        Try
            ' Strings.Split returns a one-element array holding an empty string when parms is
            ' empty, so an empty request is reported as error (1), not (2).
            Command_Args.dataArray = Strings.Split(Command_Args.parms, "|")
        Catch ee
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray IsNot Nothing Then
            ' UBound below 2 means fewer than three fields. For example, "12|on" has UBound 1 and
            ' is rejected even though the dim field is unused by "on".
            If UBound(Command_Args.dataArray) < 2 Then
                WriteMon("HSTouch Server Error", "(1) CAPIHandleStatus was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteMon("HSTouch Server Error", "(2) CAPIHandleStatus was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        ' Val reads only the leading number, so "12abc" gives 12 and "abc" gives 0. A result of 0
        ' or less fails the check below.
        dvRef = CInt(Val(Command_Args.dataArray(0).Trim))
        If dvRef < 1 Then
            WriteMon("HSTouch Server Error", "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub
        End If

        ' The second field becomes cmd. It drives the lowercase Select Case below and, if no
        ' branch handles it, the integer match against control values.
        Command_Args.cmd = Command_Args.dataArray(1)
        If Command_Args.cmd Is Nothing Then Command_Args.cmd = ""
        If Command_Args.cmd.Trim = "" Then
            WriteMon("HSTouch Server Error", "(4) CAPIHandleStatus was passed an invalid command.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleStatus was passed an invalid command." & Chr(2))
            Exit Sub
        End If
        ' Val gives 0 for text that is not a number, and CInt rounds, so "40.7" becomes 41. Only
        ' the dimab branch reads this value, and toggleonoff overwrites it.
        Try
            dimval = CInt(Val(Command_Args.dataArray(2).Trim))
        Catch ee
            dimval = 0
        End Try

        ' hsstatus collects the message of any exception thrown inside the Try below. A non-empty
        ' value turns into error (5).
        hsstatus = ""

        Try

            Dim ccl() As CAPI.CAPIControl
            Dim tcc As CAPI.CAPIControl = Nothing


            Dim dvval As Double

            ' This list serves the 9000, on and off branches and the numeric fallback. The helper
            ' functions fetch their own copy.
            ccl = hsiface.CAPIGetControl(dvRef)

            WriteDebug("CAPIHandleStatus, command:" & Command_Args.cmd.ToLower)

            Select Case Command_Args.cmd.ToLower

                ' Finds the first control whose ControlValue equals the current device value and
                ' sends its opposite: an on or dim match sends the first _Off control, and an off
                ' match sends the first _On control. If ControlUse finds no opposite, the labels
                ' "on" and "off" are tried case-insensitively. handled stays False, so "9000" then
                ' also goes through the integer match below.
                Case "9000"
                    'get the current dimmer level

                    dvval = hsiface.DeviceValue(dvRef)
                    For Each ccp In ccl
                        If ccp Is Nothing Then Continue For
                        If ccp.ControlValue = dvval Then
                            If ccp.ControlUse = ePairControlUse._On Or ccp.ControlUse = ePairControlUse._Dim Then
                                For Each tmpccp In ccl
                                    If tmpccp.ControlUse = ePairControlUse._Off Then
                                        If hsiface.CAPIControlHandler(tmpccp) <> CAPI.CAPIControlResponse.All_Success Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        End If
                                        found = True
                                        Exit For
                                    End If
                                Next
                            ElseIf ccp.ControlUse = ePairControlUse._Off Then
                                For Each tmpccp In ccl
                                    If tmpccp.ControlUse = ePairControlUse._On Then
                                        If hsiface.CAPIControlHandler(tmpccp) <> CAPI.CAPIControlResponse.All_Success Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        End If
                                        found = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' found is set only by the ControlUse branches. The label search
                            ' therefore runs only when those branches sent nothing.
                            If found Then Exit For

                            If ccp.Label.ToLower = "on" Then
                                For Each tmpccp In ccl
                                    If tmpccp.Label.ToLower = "off" Then
                                        If hsiface.CAPIControlHandler(tmpccp) <> CAPI.CAPIControlResponse.All_Success Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        End If
                                        Exit For
                                    End If
                                Next
                            ElseIf ccp.Label.ToLower = "off" Then
                                For Each tmpccp In ccl
                                    If tmpccp.Label.ToLower = "on" Then
                                        If hsiface.CAPIControlHandler(tmpccp) <> CAPI.CAPIControlResponse.All_Success Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvRef.ToString)
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Only the first control matching the current value is examined,
                            ' whether or not anything was sent for it.
                            Exit For

                        End If
                    Next

                ' Sets an absolute dim level. FindControl(_Dim) returns the first dim control with
                ' dimval written into it. When no dim control exists, dimval is clamped and
                ' matched by value or range. A dim level at or past either end is swapped for the
                ' Off or On control. For example, with min 1 and max 99, a dimval of 100 sends the
                ' _On control, and a dimval of 40 sends the dim control carrying 40.
                Case "dimab"

                    Dim mindim As Integer = GetMinDimValue(dvRef)
                    Dim maxdim As Integer = GetMaxDimValue(dvRef)
                    tcc = FindControl(dvRef, ePairControlUse._Dim, dimval)
                    If tcc Is Nothing Then
                        ' Clamping keeps the value inside what the device's controls accept. With
                        ' min 0 and max 255, a request of 300 becomes 255 before the value lookup.
                        If dimval > maxdim Then dimval = maxdim
                        If dimval < mindim Then dimval = mindim
                        tcc = FindControl(dvRef, CDbl(dimval))
                        If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                            WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                        End If
                        handled = True
                    Else
                        If tcc.ControlValue <= mindim Then
                            tcc = FindControl(dvRef, ePairControlUse._Off, dimval)
                        ElseIf tcc.ControlValue >= maxdim Then
                            tcc = FindControl(dvRef, ePairControlUse._On, dimval)
                        End If
                        If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                            WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                        End If
                        handled = True
                    End If

                ' Sends the first _On control. Without one, it sends the control whose value or
                ' range matches the highest dim value. If neither is found, handled stays False,
                ' and the fallback's Convert.ToInt32("on") throws, so the client gets error (5).
                Case "on"

                    If ccl IsNot Nothing Then
                        For Each tcc In ccl
                            If tcc IsNot Nothing AndAlso tcc.ControlUse = ePairControlUse._On Then
                                handled = True
                                If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            End If
                        Next
                        If Not handled Then
                            Dim mxdim As Integer = GetMaxDimValue(dvRef)
                            tcc = FindControl(dvRef, CDbl(mxdim))
                            If tcc IsNot Nothing Then
                                handled = True
                                If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                            End If

                        End If
                    End If

                ' Mirrors "on": sends the first _Off control. Otherwise it sends the control
                ' matching the lowest value from GetMinDimValue.
                Case "off"

                    If ccl IsNot Nothing Then
                        For Each tcc In ccl
                            If tcc IsNot Nothing AndAlso tcc.ControlUse = ePairControlUse._Off Then
                                handled = True
                                If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    If Not handled Then
                        Dim mindim As Integer = GetMinDimValue(dvRef)
                        tcc = FindControl(dvRef, CDbl(mindim))
                        If tcc IsNot Nothing Then
                            handled = True
                            If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                            End If
                        End If
                    End If

                ' Reads the current value and finds its control. On or Dim sends the _Off control,
                ' and Off sends the _On control. A control with any other use is sent as it was
                ' found. handled is set even when no control matches, so a success reply goes out
                ' without anything being sent.
                Case "toggleonoff"

                    dimval = hsiface.DeviceValue(dvRef)
                    WriteDebug("Current value & " & dimval.ToString)
                    'get the dim cc
                    tcc = FindControl(dvRef, CDbl(dimval))
                    If tcc IsNot Nothing Then
                        WriteDebug("found ccobj for dimval, controluse:" & tcc.ControlUse.ToString)
                        If tcc.ControlUse = ePairControlUse._On Or tcc.ControlUse = ePairControlUse._Dim Then 'on
                            tcc = FindControl(dvRef, ePairControlUse._Off, dimval)
                            WriteDebug("got ccobj for _On or _Dim")
                        ElseIf tcc.ControlUse = ePairControlUse._Off Then 'off
                            tcc = FindControl(dvRef, ePairControlUse._On, dimval)
                            WriteDebug("got ccobj for _Off")
                        End If
                        'now send tcc 
                        If tcc IsNot Nothing Then
                            If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                            End If
                        End If
                    End If
                    handled = True

            End Select

            ' Fallback: cmd is read as an integer and sent through the first control whose range
            ' contains it (inclusive) or, when the control has no range, whose ControlValue equals
            ' it. For example, "3" matches a control with range 1 to 10. Text that is not a number
            ' throws and is reported as error (5).
            If Not handled Then

                ' Handles other commands
                If ccl IsNot Nothing Then

                    For Each tcc In ccl
                        If tcc Is Nothing Then Continue For
                        If tcc.Range IsNot Nothing Then
                            If Convert.ToInt32(Command_Args.cmd) >= tcc.Range.RangeStart And Convert.ToInt32(Command_Args.cmd) <= tcc.Range.RangeEnd Then
                                handled = True
                                If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            End If
                        Else
                            If tcc.ControlValue = Convert.ToInt32(Command_Args.cmd) Then
                                handled = True
                                If hsiface.CAPIControlHandler(tcc) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvRef.ToString)
                                End If
                                Exit For
                            End If
                        End If
                    Next
                End If


            End If

        Catch ex As Exception
            ' Every exception in the block, including conversion failures in the fallback, ends
            ' here and is reported as error (5) instead of reaching the caller.
            hsstatus = ex.Message
        End Try
        If hsstatus Is Nothing Then hsstatus = ""
        If hsstatus.Trim <> "" Then
            WriteMon("HSTouch Server Error", "(5) CAPIHandleStatus failed with reason: " & hsstatus)
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleStatus failed with reason: " & hsstatus & Chr(2))
            Exit Sub
        End If

        ' cmd_type is compared trimmed and uppercase. Only COMMAND_NOACK suppresses the success
        ' reply, and error replies above are sent regardless.
        If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then
            ReplySuccess(Command_Args)
        End If

    End Sub

    ''' <summary>
    ''' Returns the first non-null control whose range includes Value at both ends, or, for a
    ''' control with no range, whose ControlValue equals Value exactly. Returns Nothing when none
    ''' matches, and callers such as dimab pass that result straight to CAPIControlHandler.
    ''' </summary>
    Private Function FindControl(dvRef As Integer, ByVal Value As Double) As CAPI.CAPIControl

        Dim ccp As CAPI.CAPIControl
        Dim ccl() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
        For Each ccp In ccl
            If ccp Is Nothing Then Continue For
            If ccp.Range IsNot Nothing Then
                If Value >= ccp.Range.RangeStart And Value <= ccp.Range.RangeEnd Then
                    Return ccp
                End If
            Else
                If ccp.ControlValue = Value Then
                    Return ccp
                End If
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first control with the requested ControlUse. For _Dim, DimValue is written into
    ''' that control's ControlValue so the handler sends that level. The value is ignored for other
    ''' uses, and the default 0 is then harmless.
    ''' </summary>
    Private Function FindControl(dvRef As Integer, Which As ePairControlUse, Optional DimValue As Double = 0) As CAPI.CAPIControl

        Dim ccp As CAPI.CAPIControl
        Dim ccl() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
        For Each ccp In ccl
            If ccp Is Nothing Then Continue For
            If ccp.ControlUse = Which Then
                If Which = ePairControlUse._Dim Then
                    ccp.ControlValue = DimValue
                End If
                Return ccp
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the smallest ControlValue among _Dim controls, or, when there are none, the smallest
    ''' among all other controls. Ranges are not consulted. For example, Off=0 with dim values 1 to
    ''' 99 gives 1, and On=100 with Off=0 and no dim control gives 0. With no non-null controls the
    ''' 999999999 start value comes back unchanged.
    ''' </summary>
    Private Function GetMinDimValue(dvRef As Integer) As Integer

        Dim ccp As CAPI.CAPIControl
        Dim dimval As Integer = 999999999
        Dim offval As Integer = 999999999
        Dim hasdimval As Boolean

        Dim ccl() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
        For Each ccp In ccl
            If ccp Is Nothing Then Continue For
            If ccp.ControlUse = ePairControlUse._Dim Then
                hasdimval = True
                If ccp.ControlValue < dimval Then dimval = CInt(ccp.ControlValue)
            Else
                If ccp.ControlValue < offval Then offval = CInt(ccp.ControlValue)
            End If
        Next

        If hasdimval Then
            Return dimval
        Else
            Return offval
        End If

    End Function

    ''' <summary>
    ''' Returns the highest level among _Dim controls. A ranged dim control contributes its RangeEnd
    ''' and replaces the running value outright, so the last ranged one wins. Without dim controls,
    ''' the highest other ControlValue is returned. Both values start at 0, so all-negative values
    ''' give 0. For example, a dim range of 1 to 99 gives 99.
    ''' </summary>
    Private Function GetMaxDimValue(dvRef As Integer) As Integer

        Dim ccp As CAPI.CAPIControl
        Dim dimval As Integer
        Dim onval As Integer
        Dim hasdimval As Boolean

        dimval = 0
        onval = 0

        Dim ccl() As CAPI.CAPIControl = hsiface.CAPIGetControl(dvRef)
        For Each ccp In ccl
            If ccp Is Nothing Then Continue For
            If ccp.ControlUse = ePairControlUse._Dim Then
                hasdimval = True
                If ccp.Range IsNot Nothing Then
                    dimval = Convert.ToInt32(ccp.Range.RangeEnd)
                ElseIf ccp.ControlValue > dimval Then
                    dimval = CInt(ccp.ControlValue)
                End If
            Else
                If ccp.ControlValue > onval Then onval = CInt(ccp.ControlValue)
            End If
        Next

        If hasdimval Then
            Return dimval
        Else
            Return onval
        End If

    End Function

#End Region

    ''' <summary>
    ''' Expects parms as "ref|graph type|start|end|colorspec", and all five fields are needed. The
    ''' graph type is converted to an integer and back to text, so a type that is not a number is
    ''' rejected. Any failure replies with an empty payload.
    ''' </summary>
    Protected Sub EnergyCommand_GetGraph(Command_Args As Command_Data)

        'get energy historical graph for all device and/or childs from reftype range
        '       graph type is a reference into the getGraph type which could be by hour (separated by reftype), by day, by week (max for HSTouch), by month, by year

        Dim dvref As Integer
        Dim reftype As String = ""
        Dim startdate As Integer
        Dim enddate As Integer
        Dim colorspec As String = ""

        Try
            Command_Args.dataArray = Strings.Split(Command_Args.parms, "|") 'this is data passed in from the client
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        Try
            ' A Nothing dataArray or a missing index throws here too. It is handled by the same
            ' empty reply as a field that is not a number.
            dvref = Convert.ToInt32(Command_Args.dataArray(0))
            reftype = CStr(Convert.ToInt32(Command_Args.dataArray(1)))
            startdate = Convert.ToInt32(Command_Args.dataArray(2))
            enddate = Convert.ToInt32(Command_Args.dataArray(3))
            colorspec = Command_Args.dataArray(4)

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            WriteDebug("Exception building energy graph: " & ex.Message)
            Exit Sub
        End Try


        Try

            ' Using disposes the returned image once it has been encoded and sent. A Nothing image
            ' also produces the empty payload.
            Using objimage As System.Drawing.Image = hsiface.Energy_GetGraph(dvref, reftype, startdate, enddate, colorspec)  'returns image
            If objimage IsNot Nothing Then

                Dim myimageconverter As New ImageConverter
                ' ImageConverter produces the image's encoded bytes. Base64 text contains only
                ' letters, digits, "+", "/" and "=", so it cannot contain the "|" or Chr(2)
                ' framing characters.
                Dim b64string As String = Convert.ToBase64String(CType(myimageconverter.ConvertTo(objimage, GetType(Byte())), Byte()))

                Command_Args.sender.SendData(Command_Args.id & "|" & b64string & Chr(2))
            Else
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))

            End If
            End Using

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
        End Try

    End Sub

    ''' <summary>
    ''' Sends every graph data id as "id" ChrW(3) "name", each followed by ChrW(6), including the
    ''' last. Records come out in ascending key order from the SortedList. An empty or missing list
    ''' still replies with "id|" and the terminator.
    ''' </summary>
    Protected Sub EnergyCommand_GetGraphTypes(Command_Args As Command_Data)

        Dim sbreturn As New System.Text.StringBuilder
        Dim slist As SortedList(Of Integer, String)
        Try
            slist = hsiface.Energy_GetGraphDataIDs()
            If slist IsNot Nothing AndAlso slist.Count > 0 Then

                For Each kvp As KeyValuePair(Of Integer, String) In slist

                    sbreturn.Append(kvp.Key.ToString & Global.Microsoft.VisualBasic.ChrW(3) & kvp.Value & Global.Microsoft.VisualBasic.ChrW(6))

                Next
            End If
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            WriteDebug("Exception building energy graph references: " & ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id & "|" & sbreturn.ToString & Chr(2))


    End Sub

    ''' <summary>
    ''' Uses the same record format as the graph types reply, built from Energy_GetEnergyRefs(True).
    ''' The trailing ChrW(6) after every record is kept.
    ''' </summary>
    Protected Sub EnergyCommand_GetAvailableEnergyDevices(Command_Args As Command_Data)

        'return a list of devices that could be used to build energy views, and childres of it as well

        Dim sb_return As New System.Text.StringBuilder

        Dim slist As SortedList(Of Integer, String)
        Try
            slist = hsiface.Energy_GetEnergyRefs(True)
            If slist IsNot Nothing AndAlso slist.Count > 0 Then

                For Each kvp As KeyValuePair(Of Integer, String) In slist

                    sb_return.Append(kvp.Key.ToString & Global.Microsoft.VisualBasic.ChrW(3) & kvp.Value & Global.Microsoft.VisualBasic.ChrW(6))

                Next
            End If

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            WriteDebug("Exception building available energy devices references: " & ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id & "|" & sb_return.ToString & Chr(2))

    End Sub

    ''' <summary>
    ''' Walks the devices visible to the sending client's user. For each energy child device it
    ''' reports its parent, found as its first associated device, with a total for the child's type.
    ''' One record is written per matching child, so a parent with two kWh children appears twice.
    ''' Unlike the lists above, ChrW(6) goes only between records.
    ''' </summary>
    Protected Sub EnergyCommand_GetAll(Command_Args As Command_Data)
        'return a list of devices that could be used to build energy views, and childres of it as well

        Dim sb_return As New System.Text.StringBuilder
        Dim dvE As Scheduler.clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
        If dvE Is Nothing Then

            WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
            ' This path returns an empty reply to the client.
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            Exit Sub
        End If

        Try
            For Each dv As Scheduler.Classes.DeviceClass In dvE.LocalCopy
                Dim tdti As DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(Nothing)
                Dim BaseDev As Scheduler.Classes.DeviceClass = Nothing
                ' Only devices using the energy API and related as children are reported. Parents
                ' and other devices are skipped.
                If tdti.Device_API = Enums.eDeviceAPI.Energy Then
                    If dv.Relationship(Nothing) = Enums.eRelationship.Child Then
                        Try
                            ' A child without associated devices throws here. The exception is
                            ' swallowed, BaseDev stays Nothing, and the child is skipped.
                            BaseDev = GetDeviceByRefLocal(dv.AssociatedDevices(Nothing)(0))
                        Catch ex As Exception
                        End Try

                        If BaseDev IsNot Nothing Then
                            ' Only these four energy types produce records; every other energy
                            ' type is ignored.
                            Select Case tdti.Device_Type
                                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh_Cost
                                    If sb_return.Length > 0 Then
                                        sb_return.Append(Global.Microsoft.VisualBasic.ChrW(6))
                                    End If

                                    ' A record holds type code, parent ref, name, location,
                                    ' location2 and total, separated by ChrW(3). The total comes
                                    ' from EnergyGetTotalValueForRoot for the same type.
                                    sb_return.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh_Cost).ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Ref.ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Name & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location2 & Global.Microsoft.VisualBasic.ChrW(3) & EnergyGetTotalValueForRoot(BaseDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh_Cost).ToString)
                                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Gas_kWh
                                    If sb_return.Length > 0 Then
                                        sb_return.Append(Global.Microsoft.VisualBasic.ChrW(6))
                                    End If

                                    sb_return.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Gas_kWh).ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Ref.ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Name & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location2 & Global.Microsoft.VisualBasic.ChrW(3) & EnergyGetTotalValueForRoot(BaseDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Gas_kWh).ToString)
                                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Power
                                    If sb_return.Length > 0 Then
                                        sb_return.Append(Global.Microsoft.VisualBasic.ChrW(6))
                                    End If

                                    sb_return.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Power).ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Ref.ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Name & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location2 & Global.Microsoft.VisualBasic.ChrW(3) & EnergyGetTotalValueForRoot(BaseDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Power).ToString)
                                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh
                                    If sb_return.Length > 0 Then
                                        sb_return.Append(Global.Microsoft.VisualBasic.ChrW(6))
                                    End If

                                    sb_return.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh).ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Ref.ToString & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Name & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location & Global.Microsoft.VisualBasic.ChrW(3) & BaseDev.Location2 & Global.Microsoft.VisualBasic.ChrW(3) & EnergyGetTotalValueForRoot(BaseDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.kWh).ToString)
                            End Select
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
            WriteDebug("Exception building energy information: " & ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id & "|" & sb_return.ToString & Chr(2))

    End Sub

    ''' <summary>
    ''' Sums DeviceValueEx over the root's associated devices whose type equals api. Devices not
    ''' found locally are skipped, and a Nothing root gives 0.
    ''' </summary>
    Private Function EnergyGetTotalValueForRoot(dvroot As Scheduler.Classes.DeviceClass, api As DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy) As Double

        Dim answer As Double = 0

        If dvroot IsNot Nothing Then
            If dvroot.AssociatedDevices IsNot Nothing Then
                ' The loop reads each associated ref by index and looks the device up locally. A
                ' ref with no local device adds nothing.
                For i = 0 To dvroot.AssociatedDevices.Length - 1
                    Dim dvc As Scheduler.Classes.DeviceClass = GetDeviceByRefLocal(dvroot.AssociatedDevices(Nothing)(i))
                    If dvc IsNot Nothing Then
                        If dvc.DeviceType_Get(Nothing).Device_Type = api Then
                            answer += hsiface.DeviceValueEx(dvc.Ref)
                        End If
                    End If
                Next
            End If
        End If

        ' Power totals keep their decimals, and the other types are rounded to a whole number. For
        ' example, kWh children of 12.4 and 3.3 give 15.7, sent as 16, while Power values of 1.2
        ' and 0.5 are sent as 1.7.
        Select Case api
            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Power
                Return answer
            Case Else
                Return Math.Round(answer, 0) 'no decimals
        End Select


    End Function


End Class
End Namespace

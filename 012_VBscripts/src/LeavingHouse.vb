'This script runs at the TestModeInactive event. It's purpose is to handle the sequence of things to do when 
'we press the Leaving House button

'=====================================================================================================================
'=====================================================================================================================
Class LeavingHouse

    ''' <summary>
    ''' Runs for about 195 seconds (a 15 s wait plus 180 s). It stops after the first wait if the
    ''' alarm area value is not 1.
    ''' </summary>
    Public Sub Main(ByVal Parms As Object)
        'runs async
        'Ceiling light day time/night time check
        If (Now.TimeOfDay < CType(hs.Sunrise, Date).TimeOfDay) Or (Now.TimeOfDay > CType(hs.Sunset, Date).TimeOfDay) Then
            ' Only the time of day is compared, so these lights come on only before sunrise or
            ' after sunset.
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Garage Ceiling Link"), True, "Activate"))  ' Full ON
            hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Main Kitchen Counter Puck Lights"), True, "On"))
        End If
        'wait for the gate to close. If we left wothout turning gate totally off, then go ahead and turn everything off
        hs.WaitSecs(15)
        'make sure everyone has left
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Lantavans]")) <> 1 Then
            'Not everyone has left. Exit so they do not lose their lights (I don't want to look like an idiot)
            Exit Sub
        End If

        'change virtual house status to Away (will auto set HS Mode Away)
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Virtual Virtual HouseOccupied"), True, "Away"))

        ' change status script (event?) kicks in...
        'turn off lights. Kitchen look. Upstairs Office. Leaving House Link will also turn off most of the lights
        'we use the device leaving house automation device as a health check of the kitchen hotkeys status
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Main Kitchen All Kitchen OFF"), True, "On"))
        hs.TriggerEvent("TurnTVsOFF")
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Sonos Master Master"), True, "All Zones Pause"))
        ' Parameters to SendAnEmail.vb are separated by "~".
        hs.RunScriptFunc(("SendAnEmail.vb"), "Main", "Empty~5550100123@txt.att.net~Empty House", True, True)
        'Security system will Arm Away automatically

        'Turn off gate...
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Leaving House Link"), True, "Off"))

        'for the next 3 minutes check to see if we should put things back the way they were before we left
        Dim zLeaveOK As Boolean = True
        ' The garage light is turned off 180 seconds after the rest. Deactivate is sent even when
        ' it was never activated.
        hs.WaitSecs(180)
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Garage Ceiling Link"), True, "Deactivate"))

    End Sub

End Class
'=====================================================================================================================
'Namespace VBscripts
'=====================================================================================================================

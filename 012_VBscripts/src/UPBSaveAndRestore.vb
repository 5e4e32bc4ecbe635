Option Strict On
Option Explicit On
Imports System
Imports System.IO
Imports System.Data.SQLite
Imports HomeSeerAPI

''' <summary>
''' Before a vacuum run, saves the state of the lights in each room the user names and snaps those
''' rooms' links on. Stop then sets every saved light back. The saved list lives in an HS variable
''' so it survives between separate voice calls.
''' </summary>
Public Class UPBSaveAndRestore

#Region "Amazon Alexa"
    ''' <summary>
    ''' Name of the HS variable that holds the saved light states. Every save, read and clear in
    ''' this class uses it.
    ''' </summary>
    Private Const RoombaHsVar As String = "RoombaStatusList"

    ''' <summary>
    ''' Runs the kitchen branch directly with a request in the same "said|..." form the voice calls
    ''' use.
    ''' </summary>
    Sub Main(ByVal Parms As Object)
        Dim RoomsToClean = AlexaRoombaNextRoom("kitchen|#")

    End Sub

    ''' <summary>
    ''' Saves an empty list to start a run. States left by an earlier run that never reached Stop
    ''' are dropped, so they cannot be restored later by mistake.
    ''' </summary>
    Public Function AlexaRoombaStart(ByVal AlexaRequest As String) As String
        Dim preUpbStatusList As New Dictionary(Of String, String)
        hs.WriteLog("RoombaStart", "Input:" + AlexaRequest)
        ' Create new preUPBStatusList to clear out any old data
        preUpbStatusList = New Dictionary(Of String, String) ' eliminate any old info from previous run
        preUpbStatusList.Clear()
        SaveStatus(RoombaHsVar, preUpbStatusList)
        Return "Say a room to clean or just say FINISHED?"
    End Function


    ''' <summary>
    ''' Only the text before the first "|" is used. Branches are tested top to bottom and the first
    ''' match wins, so a phrase naming two rooms only gets the first matching branch. Calling a room
    ''' sub again is harmless for restore: a light already in the saved list keeps its first saved
    ''' state.
    ''' </summary>
    Public Function AlexaRoombaNextRoom(ByVal AlexaRequest As String) As String

        Dim preUpbStatusList As New Dictionary(Of String, String)

        hs.WriteLog("Roomba Start", "Input:" + AlexaRequest)

        Dim RoomInput = AlexaRequest.Split(CChar("|"))
        ' get only what was said
        Dim UserDidSay = RoomInput(0)
        ' Upper-casing makes matching case-insensitive. Contains on the word array compares whole
        ' words, so "KITCHENS" does not match "KITCHEN".
        Dim userResponse = UserDidSay.ToUpper.Trim.ToUpper
        Dim UserInputWords() As String = userResponse.Split(CChar(" "))


        ' The whole reply is compared here, not single words. "I AM DONE" falls through the room
        ' checks to the not-understood reply.
        If userResponse = "NO" Or userResponse = "NONE" Or userResponse = "DONE" Or userResponse = "FINISHED" Then
            Return "ok, you are now ready to run roomba to clean your floors"

        ElseIf UserInputWords.Contains("KITCHEN") Then
            GreatRoom() : Kitchen()
            Return "ready to clean kitchen. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("GREAT") Then
            GreatRoom()
            Return "ready to clean Great Room, tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("HALLWAY") Or UserInputWords.Contains("HALL") Then
            GreatRoom() : HallWay() : DiningRoom() : Foyer()
            Return "ready to clean hallway. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("ENTRY") Or UserInputWords.Contains("FOYER") Or UserInputWords.Contains("ENTRYWAY") Then
            GreatRoom() : DiningRoom() : Foyer()
            Return "ready to clean the foyer. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("DINING") Or UserInputWords.Contains("DININGROOM") Then
            GreatRoom() : DiningRoom()
            Return "ready to clean the dining room. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("OFFICE") Then
            GreatRoom() : HallWay() : DiningRoom() : Foyer() : Office()
            Return "ready to clean the office. tell me another room name or say FINISHED?"


        ElseIf UserInputWords.Contains("FRONT") Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : FrontBedroom()
            Return "ready to clean front bedroom. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("MIDDLE") Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : MiddleBedroom()
            Return "ready to clean middle bedroom. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("JACK") Or UserInputWords.Contains("JILL") Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : MiddleBedroom() : FrontBedroom() : JackJill()
            Return "ready to clean jack and jill bath. tell me another room name or say FINISHED?"

        ElseIf (UserInputWords.Contains("GUEST") Or UserInputWords.Contains("HALL") Or UserInputWords.Contains("HALLWAY")) And (UserInputWords.Contains("BATH") Or UserInputWords.Contains("BATHROOM")) Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : GuestBath()
            Return "ready to clean the hall bath room. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("MASTER") And (UserInputWords.Contains("BED") Or UserInputWords.Contains("BEDROOM")) Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : MasterBedroom()
            Return "ready to clean the master bed room. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("MASTER") And (UserInputWords.Contains("BATH") Or UserInputWords.Contains("BATHROOM")) Then
            GreatRoom() : DiningRoom() : Foyer() : HallWay() : MasterBedroom()
            Return "ready to clean the master bath room. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("SUN") Or UserInputWords.Contains("SON") Or UserInputWords.Contains("MISSOURI") Or UserInputWords.Contains("SUNROOM") Then
            GreatRoom() : Kitchen() : SunRoom()
            Return "ready to clean the missouri room. tell me another room name or say FINISHED?"

        ElseIf UserInputWords.Contains("LAUNDRY") Or UserInputWords.Contains("LAUNDRYROOM") Then
            GreatRoom() : Kitchen() : Laundry()
            Return "ready to clean the laundry room. tell me another room name or say FINISHED?"

        Else
            Return "i did not understand that. tell me another room name or say FINISHED?"
        End If


    End Function
    ''' <summary>
    ''' Every room sub follows this order: snapshot the current state of each light in the link,
    ''' merge it into the saved list, then snap the link on. The snapshot must come first, or the
    ''' saved state would already be on.
    ''' </summary>
    Friend Sub Laundry()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse
        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off

        upbStatusList = UpbRetrieveStatus("Laundry Ceiling Link")
        AddLightsToStatusList(upbStatusList)

        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Laundry Ceiling Link"), True, "Snap On", False, False))

    End Sub

    Friend Sub SunRoom()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse
        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("MissouriRoomLights")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MissouriRoomLights"), True, "Snap On", False, False))

    End Sub

    Friend Sub MasterBedroom()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("Master Bedroom All OFF")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bedroom All OFF"), True, "Snap On", False, False))
    End Sub
    Friend Sub GuestBath()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("Guest Bathroom Light Link")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Guest Bathroom Light Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub JackJill()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("JandJ ALL Link")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("JandJ ALL Link"), True, "Snap On", False, False))
    End Sub

    Friend Sub FrontBedroom()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("Front Bedroom ALL Link")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom ALL Link"), True, "Snap On", False, False))

    End Sub
    Friend Sub MiddleBedroom()
        Dim upbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        upbStatusList = UpbRetrieveStatus("Middle Bedroom ALL Link")
        AddLightsToStatusList(upbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom ALL Link"), True, "Snap On", False, False))
    End Sub
    Friend Sub Kitchen()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Kitchen OFF Link")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen OFF Link"), True, "Snap On", False, False))
    End Sub
    Friend Sub GreatRoom()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Great Room ALL OFF")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Great Room ALL OFF"), True, "Snap On", False, False))
    End Sub
    Friend Sub HallWay()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Hallway Ceiling Link")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling Link"), True, "Snap On", False, False))
    End Sub
    Friend Sub DiningRoom()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Dining Room Ceiling")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Snap On", False, False))
    End Sub
    Friend Sub Foyer()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Foyer Ceiling Link")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Foyer Ceiling Link"), True, "Snap On", False, False))
    End Sub
    Friend Sub Office()
        Dim UpbStatusList As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Dim ccResp1 As CAPI.CAPIControlResponse

        ' appends to end of existing preUpbStatusList and save in hs variable with links turned off
        UpbStatusList = UpbRetrieveStatus("Office Ceiling Link")
        AddLightsToStatusList(UpbStatusList)
        ccResp1 = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Ceiling Link"), True, "Snap On", False, False))
    End Sub

    ''' <summary>
    ''' Restores every saved light, then saves an empty list so a second Stop restores nothing. The
    ''' reported count is the number of saved entries, including any whose status text the restore
    ''' does not recognise.
    ''' </summary>
    Public Function AlexaRoombaStop(ByVal AlexaRequest As String) As String
        ' PreUPBStatus List stores the status of all Lights that were changed
        Dim preUpbStatusList As New Dictionary(Of String, String)

        preUpbStatusList = GetStatus(RoombaHsVar)
        UpbRestoreStates(preUpbStatusList)
        AlexaRoombaStop = preUpbStatusList.Count.ToString + " lights will be returned to their original state"
        preUpbStatusList = New Dictionary(Of String, String) ' clear the preUPBList variable
        SaveStatus(RoombaHsVar, preUpbStatusList)

    End Function

    ''' <summary>
    ''' Merges into the stored list, and the first saved state for a device wins. A later room that
    ''' snaps on a light already turned on by an earlier room cannot replace its pre-run state.
    ''' </summary>
    Private Sub AddLightsToStatusList(ByVal StatusList As Dictionary(Of String, String))
        Dim OldStatusList As New Dictionary(Of String, String)

        'Read the Current HS variable RoombaStatusList, if it does not exist you get a blank dictionary
        OldStatusList = GetStatus(RoombaHsVar)

        For Each Item As KeyValuePair(Of String, String) In StatusList
            If OldStatusList.Keys.Contains(Item.Key.ToString) Then
                ' Do Not add any item that already exists
            Else
                OldStatusList.Add(Item.Key, Item.Value)
            End If
        Next
        ' Writes back even when nothing was added, which also creates the variable on first use.
        SaveStatus(RoombaHsVar, OldStatusList)
    End Sub

    ''' <summary>
    ''' Picks the command from the first two letters of the saved status: ON, OF for Off, DI for
    ''' Dim. Any other status is skipped. Status text shorter than two characters makes Substring
    ''' throw.
    ''' </summary>
    Private Sub UpbRestoreStates(ByVal DeviceStates As Dictionary(Of String, String))
        Dim ccResp As CAPI.CAPIControlResponse
        Dim ccContr As CAPI.CAPIControl
        Dim devName As String
        Dim devValue As String
        Dim devDimVal As String


        For Each preState As KeyValuePair(Of String, String) In DeviceStates
            devName = preState.Key.ToString
            devValue = preState.Value.ToString
            Select Case devValue.ToUpper.Substring(0, 2)
                Case "ON"
                    ccResp = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(devName), True, "On", False, False))
                    If ccResp <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "ON failure=" + ccResp.ToString + "    Dev=" + devName)
                    End If

                Case "OF"
                    ccResp = hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName(devName), True, "Off", False, False))
                    If ccResp <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "OFF failure=" + ccResp.ToString + "    Dev=" + devName)
                    End If

                Case "DI"
                    ' Expects a form like "Dim 40%". Substring(4) drops "Dim " to leave "40%", and
                    ' the next line drops the last character to leave "40".
                    devDimVal = devValue.Substring(4)
                    devDimVal = devDimVal.Substring(0, devDimVal.Length - 1)
                    ' The control is found by its label, then given the level in ControlValue
                    ' before it is sent.
                    ccContr = hs.CAPIGetSingleControl(hs.GetDeviceRefByName(devName), True, "Dim (value)%", False, False)
                    ccContr.ControlValue = CInt(devDimVal)
                    ccResp = hs.CAPIControlHandler(ccContr)
                    If ccResp <> CAPI.CAPIControlResponse.All_Success Then
                        hs.WriteLog("UpbRestoreStates", "DIM  failure=" + ccResp.ToString + "    Dev=" + devName)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Any exception from creating the variable is ignored so the save still runs. Only a non-empty
    ''' message from SaveVar is logged.
    ''' </summary>
    Private Sub SaveStatus(ByVal HsVar As String, ByVal UpbStatus As Dictionary(Of String, String))
        ' create the UpbSaveStatus variable if it does not exist
        Dim ErrorMessage As String

        Try
            ErrorMessage = hs.CreateVar(HsVar)
        Catch ex As Exception

        End Try

        ' save the status to the variable
        ErrorMessage = hs.SaveVar(HsVar, UpbStatus)
        If ErrorMessage = "" Then
            ' all is well
        Else
            hs.WriteLog("UpbSaveStatus", "Error Saving to HS Variable: " + HsVar + ". Error: " + ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' An unset variable comes back as an empty dictionary instead of Nothing, so callers can
    ''' enumerate and add without checks. CType throws if the variable holds another type.
    ''' </summary>
    Private Function GetStatus(ByVal HsVar As String) As Dictionary(Of String, String)
        ' return the saved status dictionary from the HS variable
        Dim UpbStatus As Dictionary(Of String, String)

        UpbStatus = CType(hs.GetVar(HsVar), Dictionary(Of String, String))
        If UpbStatus Is Nothing Then Return New Dictionary(Of String, String)
        Return UpbStatus
    End Function

    ''' <summary>
    ''' Returns each light in the named link with its current HS status text, read from the export
    ''' file. Rows are used in file order. A type 4 row only matches once the target's type 2 row
    ''' has set TargetId, and it throws if its device's type 3 row has not been read yet.
    ''' </summary>
    Public Function UpbRetrieveStatus(ByVal TargetLinkName As String) As Dictionary(Of String, String)
        Dim TargetId As Integer
        Dim LineCount As Integer = 0
        Dim ControlCount As Integer = 0
        Dim LinkCount As Integer = 0
        Dim CurrentValue As String
        Dim Line As String
        Dim Words As String()
        Dim StatusList As New Dictionary(Of String, String)
        Dim ControlList As New Dictionary(Of Integer, String)
        Dim LightList As New Dictionary(Of String, Integer)

        ' find the UpbLink ID for the calling device
        LightList.Clear() ' clear out any existing saved status, we want a fresh look now
        ControlList.Clear()
        StatusList.Clear()

        ' The path comes from export_file in section UPSTART of UPBSpud.ini. An empty setting
        ' makes the StreamReader constructor throw.
        Dim SourceFileName As String = hs.GetINISetting("UPSTART", "export_file", "", "UPBSpud.ini")

        Using CurrentReader As New StreamReader(SourceFileName)
            Do
                Line = CurrentReader.ReadLine
                Console.WriteLine(Line)
                If Line Is Nothing Then Exit Do


                LineCount += 1
                Line = Line + ",00"
                ' "modified code 2019/08/28 - missing field in upbspud.ini
                ' add a faked third field with value = 00
                ' script will get an exception if info is needed beyond number5 filed

                Words = Line.Split(CChar(","))

                ' Field 0 is the row type. A row of type 1 ends the read before end of file.
                Select Case Words(0)
                    Case "1"
                        Exit Do
                    Case "2" ' get device id by link name
                        ControlCount += 1
                        Console.WriteLine(Words(2))

                        ' Field 2 is compared after trimming, so the caller must pass the exact
                        ' name with no surrounding spaces.
                        If Words(2).Trim = TargetLinkName Then
                            TargetId = CInt(Words(1))
                        End If
                    Case "3"  ' get control id by device id
                        ' A value of 2 in field 8 registers the device twice, under its id and
                        ' under id + 10000, for example 12 and 10012. Type 4 rows use the second
                        ' key to recognise such devices. ControlList.Add throws if a device id
                        ' repeats.
                        If CInt(Words(8)) = 2 Then
                            LinkCount += 2
                            ControlList.Add(CInt(Words(1)), Words(11).Trim + " " + Words(12).Trim)
                            ControlList.Add(CInt(Words(1)) + 10000, Words(11).Trim + " " + Words(12).Trim)
                        Else
                            LinkCount += 1
                            ControlList.Add(CInt(Words(1)), Words(11).Trim + " " + Words(12).Trim)

                        End If
                    Case "4"  ' get current value for each device id matching target link

                        If CInt(Words(4)) = TargetId Then
                            ' Devices registered twice are named with " - Ch 1" and " - Ch 2"
                            ' appended. Other devices use the plain name from fields 11 and 12.
                            If ControlList.ContainsKey(CInt(Words(3)) + 10000) Then
                                CurrentValue = ControlList(CInt(Words(3))) + " - Ch 1"
                                If Not LightList.ContainsKey(CurrentValue) Then
                                    LightList.Add(CurrentValue, CInt(Words(4)))
                                End If
                                ' device has a dimming value
                                CurrentValue = ControlList(CInt(Words(3)) + 10000) + " - Ch 2"
                                If Not LightList.ContainsKey(CurrentValue) Then
                                    LightList.Add(CurrentValue, CInt(Words(4)))
                                End If

                            Else ' device is simple ON/Off
                                CurrentValue = ControlList(CInt(Words(3)))
                                If Not LightList.ContainsKey(CurrentValue) Then
                                    LightList.Add(CurrentValue, CInt(Words(4)))
                                End If

                            End If

                        End If
                End Select
            Loop While Line IsNot Nothing
            CurrentReader.Close()
        End Using

        ' create and save the existing device state from the dictionary saved in the loop above

        For Each item As String In LightList.Keys
            ' Each collected name must match an HS device name. The status text saved here is what
            ' UpbRestoreStates later parses.
            Dim DevRef = hs.GetDeviceRefByName(item)
            CurrentValue = hs.CAPIGetStatus(DevRef).Status
            ' Keys come from LightList, which holds no duplicates, so Add cannot collide.
            StatusList.Add(item, CurrentValue)
            hs.WriteLog("UpbSave", "Saving Current State for: " + item + ":" + CurrentValue)
        Next
        Return StatusList
    End Function

#End Region

End Class

' Bedtime shutdown that fires three HomeSeer events for the kitchen lights and TVs, then sends
' "Snap Off" to a fixed list of rooms, fans and link devices. It ends by pausing all Sonos zones.
' Each control is looked up by device name and its exact label, then passed straight to
' CAPIControlHandler. The order of the calls does not depend on Parms.
Imports System
Imports System.Data.Common
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Public Class Bedtime
    Public Sub Main(Parms As Object)

        ' New String(10) makes 11 elements. Parms containing "|" replaces the array with the split
        ' result, so "a|b" leaves 2 elements, while Parms without one is stored whole in element
        ' 0.
        Dim PhysicalTrigger As String() = New String(10) {}
        PhysicalTrigger(0) = ""
        If Parms.ToString.Contains("|") Then
            PhysicalTrigger = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            PhysicalTrigger(0) = Parms.ToString
        End If
        ' MainBrain/Bedtime.vb

        hs.TriggerEvent("AllKitchenLightsOFF")
        ' TriggerEvent runs a HomeSeer event by its name, so the names must match the events
        ' exactly.
        hs.TriggerEvent("KitchenTvOff")
        hs.TriggerEvent("MoRoomTvOff")
        ' Each device name and the "Snap Off" label must match exactly, including spellings such
        ' as "Llink" further down.
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MissouriRoomLights"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MO Room Fan Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Great Room ALL OFF"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Snap Off", False, False))

        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("DeckALLOFF"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Foyer Ceiling Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling North Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling South Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Guest Bathroom Light Link"), True, "Snap Off", False, False))

        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Ceiling Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Desk Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Ceiling Light Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Lamps Llink"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Fan Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Closet Link"), True, "Snap Off", False, False))

        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Ceiling Light Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Lamps Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Ceiling Fan Link"), True, "Snap Off", False, False))

        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("JandJ ALL Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("All Basement OFF Link"), True, "Snap Off", False, False))

        ' The speakers are paused with "All Zones Pause" rather than given "Snap Off" like the
        ' rest.
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Sonos Master Master"), True, "All Zones Pause", False, False))

    End Sub

End Class

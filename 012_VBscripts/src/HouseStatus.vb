' Builds one spoken status sentence by reading devices one after another and appending a clause
' for each room or group that is active. Every device is located by its exact name through
' GetDeviceRefByName, so a renamed device must also be renamed in these strings. AlexaRequest does
' all the work and ignores its argument. Main calls it with a dummy value and discards the text.
' The order of the If blocks below is the order of the clauses in the reply. Separate rooms are
' joined in one string without any de-duplication.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Diagnostics
Imports System.Text

Imports System
Imports System.Net.Mail
Class HouseStatus
    Public Sub Main(ByVal Parms As Object)

        ' Runs the full report with an unused argument; the returned text is not used here.
        Dim rc As String = AlexaRequest("dummy")

    End Sub

    Public Function AlexaRequest(ByVal Parms As String) As String

        ' Each later clause starts with its own comma separator (",, ," or ", "), so clauses can
        ' be added, removed or reordered without fixing up neighbours.
        Dim lSB As New StringBuilder
        hs.WriteLog("HouseStatus", "script started")

        ' The alarm clause is always appended first. Its wording is the Status text that
        ' CAPIGetStatus returns for the area device, not a fixed phrase.
        lSB.Append("the house alarm is set to " & hs.CAPIGetStatus(hs.GetDeviceRefByName("Elk M1 Area Status UltraM1G3 Plugin AreaStatus 01 [Area 1 Arming Status]")).Status)

        ' basement main ceiling vents
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NCNTR (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main SWEST (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NWEST (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NEAST (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main SEAST (On/Off/Dim)")) > 5) Then
            ' Reached when any of the five main vents reads above 5, so a vent at 5 or below
            ' counts as closed. VB's Or evaluates every operand, so all five devices are read even
            ' after the first match.
            lSB.Append(",, , a basement main ceiling vent is open")
        End If
        ' The three bedroom vents use the same above-5 rule as the main vents and produce one
        ' shared clause.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm EAST (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm WEST (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm BATH (On/Off/Dim)")) > 5) Then
            lSB.Append(",, , a basement bedroom ceiling vent is open")
        End If

        ' The west sewing vent name has two spaces before "(On/Off/Dim)". It is matched exactly as
        ' written.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Sewing WEST  (On/Off/Dim)")) > 5) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Sewing EAST (On/Off/Dim)")) > 5) Then
            lSB.Append(",, , a basement sewing room ceiling vent is open")
        End If


        ' The door sensors use a different rule from the vents: any nonzero value counts as open,
        ' and each door gets its own clause.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Storage Door East Open/Close")) <> 0 Then
            lSB.Append(",, , basement storage door east is open")
        End If
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Storage Door West Open/Close")) <> 0 Then
            lSB.Append(",, , basement storage door west is open")
        End If
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Cedar Closet Door Open/Close")) <> 0 Then
            lSB.Append(",, , basement cedar closet door is open")
        End If

        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom West Lamp")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom N Bed Lamp")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom S Bed Lamp")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bath Shower")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Closet")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bdrm Ceiling Wes")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bdrm Bed South")) <> 0) Then
            ' The lights use a nonzero rule. Any one of the seven bedroom devices being on gives a
            ' single clause, however many are on.
            lSB.Append(", , a basement bedroom light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor W Ceiling")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor Ctr Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor SE Ceiling")) <> 0) Then
            lSB.Append(", a basement storage area light is on")
        End If
        ' With Office Desk at 0 and Office Ceiling at 100, the Or is true and exactly one "an
        ' office light is on" clause is added.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Office Desk")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Office Ceiling")) <> 0) Then
            lSB.Append(", an office light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Kitchen Table")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Passthrough")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen East Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Island Pendants")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Passthrough Cab")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Counter Pucks")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Top Pucks")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Cooking Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Sink Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Stove Ceiling")) <> 0) Then
            ' Ten kitchen devices collapse into this one clause.
            lSB.Append(", a kitchen light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Main Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement South Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stairs")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Game Table")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Bar Lights")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Hallway Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Closet Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Basement East Ceiling")) <> 0) Then
            ' Covers eight devices in the main basement room; the storage-area lights have their
            ' own block above.
            lSB.Append(", a basement main room light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck Cntr")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck West")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck East")) <> 0) Then
            lSB.Append(", a lower deck light is On")
        End If
        ' The deck switches are split by channel. Both channels of the left switch report the
        ' heater, channel 1 of the right switch reports the fans, and the middle switch plus right
        ' channel 2 report the lights.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Left Switch - Ch 1")) <> 0) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Left Switch - Ch 2")) <> 0) Then
            lSB.Append(", a deck heater is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Right Switch - Ch 1")) <> 0) Then
            lSB.Append(", the deck fans are on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Middle Switch - Ch 1")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Middle Switch - Ch 2")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Right Switch - Ch 2")) <> 0) Then
            lSB.Append(", a deck light is on")
        End If
        ' The night light has its own clause, separate from the vanity and ceiling lights below
        ' it.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Night Light")) <> 0) Then
            lSB.Append(", jack and jill bathroom night light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Vanity Light")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Light")) <> 0) Then
            lSB.Append(", a jack and jill bathroom light is on")
        End If
        ' Heat and fan in this bathroom are reported separately from its lights, each from one
        ' device.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Heat")) <> 0) Then
            lSB.Append(", jack and jill bathroom ceiling heat is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Fan")) <> 0) Then
            lSB.Append(", jack and jill bathroom ceiling fan is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Lamps")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Ceiling Light")) <> 0) Then
            lSB.Append(", a middle bedroom light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Ceiling Fan")) <> 0) Then
            lSB.Append(", the middle bedroom fan is on")
        End If
        ' Any one of the nine master bath devices being nonzero gives one clause. The fan and
        ' floor heat are reported separately.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath MRT Counter")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Ceiling")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Tub")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Outside Shower")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Shower")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Toilet Light")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath MRT Vanity")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Accent Light")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath EJT Vanity")) <> 0) Then
            lSB.Append(", a master bath light is on")
        End If
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Fan")) <> 0) Then
            lSB.Append(", master bath ceiling fan is on")
        End If
        ' If any of these four devices is nonzero, fans and fire place included, the great room
        ' light clause is produced.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room East Ceiling Fan")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room West Ceiling Fan")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room Lamps")) <> 0) _
         Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room Fire Place")) <> 0) Then
            lSB.Append(", a great room light is on")
        End If

        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Garage Garage Ceiling")) <> 0) Then
            lSB.Append(", ' the garage light is on")
        End If
        ' The garage test is reversed: a door counts as open when its zone value is anything other
        ' than 1. With values 1 and 0, the second operand is true and the clause is added.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 066 [Garage Door SO]")) <> 1) _
        Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 067 [Garage Door NO]")) <> 1) Then
            lSB.Append(", , a garage door is open")
        End If
        ' The guests flag must equal exactly 1, while the Christmas flag below accepts any
        ' positive value.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual Guests")) = 1) Then
            lSB.Append(", we have house guests")
        End If

        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsXmas")) > 0) Then
            lSB.Append(", house is set for christmas")
        End If


        ' Floor heat is tested on its own device, separate from the master bath light group.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Floor")) <> 0) Then
            lSB.Append(", master bath floor heat is on")
        End If
        ' Each player counts as playing only when its state value equals exactly 1. Any other
        ' value is silent.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Office State")) = 1) Then
                lSB.Append(", office sonos is playing")
            End If
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Kitchen State")) = 1) Then
                lSB.Append(", kitchen sonos is playing")
            End If
            ' The east and west deck players share one clause, so both playing still adds it only
            ' once.
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Deck East State")) = 1) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Deck West State")) = 1) Then
                lSB.Append(", deck sonos is playing")
            End If
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Sewing Room State")) = 1) Then
                lSB.Append(", sewing room sonos is playing")
            End If
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Master Bedroom State")) = 1) Then
                lSB.Append(", master bedroom sonos is playing")
            End If
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Basement State")) = 1) Then
                lSB.Append(", basement sonos is playing")
            End If
            If (hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Great Room State")) = 1) Then
                lSB.Append(", great room sonos is playing")
            End If
        ' If any of the six valves reads above zero, one sprinkler clause is added.
        If (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Front")) > 0) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Side")) > 0) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Back")) > 0) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Back")) > 0) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Driveway")) > 0) Or (hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Front")) > 0) Then
            lSB.Append(", lawn sprinklers are running")
        End If

            ' Fallback text used only when the builder is empty.
            If lSB.Length < 1 Then lSB.Append("nothing to report")

            ' Returns the concatenated sentence with every clause in the order tested above.
            Return (lSB.ToString())
    End Function

End Class

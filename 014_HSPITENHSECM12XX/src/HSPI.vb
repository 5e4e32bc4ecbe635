' Receives comma-separated text packets from up to three energy monitor units over UDP, turns
' their fixed-position fields into device values and strings on the hs host, tracks monthly energy
' and cost, and keeps a rolling 24-hour table of readings. InitIO loads settings and calls
' InitCommon, which builds a synchronized queue, hands it to a tenEcmReceive listener and starts a
' 500 ms timer. On each tick CheckQueueForPackets takes at most one packet off that queue and
' passes it to ProcessEcmPackets, which validates it, throttles repeats, posts only readings that
' moved past configured deadbands, rolls the monthly totals for unit 1 and appends an hourly row.
' The Saved fields carry state from one packet to the next, and all configuration and monthly
' bookkeeping live in an INI file reached only through GetSetting and SaveSetting, which write
' defaults back on first read. ShutdownIO stops the timer and the listener and clears the enabled
' flag so InitIO can run again.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Text
Imports System.Timers
Imports System.Net


''' <summary>
''' Plugin object that holds all per-unit state in paired Saved/Delta fields; it inherits
''' MarshalByRefObject so it can be used by reference across application domain boundaries, and its
''' public members form the interface the host calls.
''' </summary>
<Serializable()> Public Class HSPI
    Inherits MarshalByRefObject

    ' Globals
    Dim AlreadyDisplayedError As Boolean
    ''' <summary>
    ''' Set only around the ProcessEcmPackets call in CheckQueueForPackets; if a tick finds it still
    ''' True, the packet it just dequeued is logged and discarded instead of processed.
    ''' </summary>
    Dim CurrentlyProcessingPacket As Boolean = False

    ' ECM Receive variables
    Private WithEvents EcmReceiver As tenEcmReceive

    ''' <summary>
    ''' Read from General/UdpPort by LoadSettings (default 3741) and passed to the receiver in
    ''' InitCommon, so LoadSettings has to run before InitCommon.
    ''' </summary>
    Dim UdpPort As Integer
    ''' <summary>
    ''' Unit number of the packet being processed, taken from the packet's first two characters;
    ''' only 1, 2 and 3 get past the first Select Case in ProcessEcmPackets.
    ''' </summary>
    Dim SavedEcmNumber As Integer = 0
    ''' <summary>
    ''' Each SavedX holds the last value posted to its device and each DeltaX its deadband: a
    ''' reading is posted, and SavedX replaced, only when it differs from SavedX by more than
    ''' DeltaX. The Delta initializers here are replaced by LoadSettings with values from the
    ''' Triggers section.
    ''' </summary>
    Dim SavedCh1Watts As Double = 0D
    Dim DeltaCh1Watts As Double = 100
    Dim SavedCh1Amps As Double = 0
    ''' <summary>
    ''' Amps deadband is in amps, compared with readings already scaled down from hundredths, so a
    ''' value of 5 means a change of more than 5.00 A.
    ''' </summary>
    Dim DeltaCh1Amps As Double = 5
    Dim SavedCh2Amps As Double = 0
    Dim DeltaCh2Amps As Double = 5
    Dim SavedCh2Watts As Double = 0
    Dim DeltaCh2Watts As Double = 100
    Dim SavedCh1PolarWatts As Double = 0
    Dim DeltaCh1PolarWatts As Double = 100
    Dim SavedCh2PolarWatts As Double = 0
    Dim DeltaCh2PolarWatts As Double = 100
    Dim SavedAux1Watts As Double = 0D
    ''' <summary>
    ''' Aux deadbands start at 25 W here, but LoadSettings replaces them with the INI value, which
    ''' GetSetting defaults to 50 W.
    ''' </summary>
    Dim DeltaAux1Watts As Double = 25
    Dim SavedAux2Watts As Double = 0D
    Dim DeltaAux2Watts As Double = 25
    Dim SavedAux3Watts As Double = 0D
    Dim DeltaAux3Watts As Double = 25
    Dim SavedAux4Watts As Double = 0D
    Dim DeltaAux4Watts As Double = 25
    Dim SavedAux5Watts As Double = 0D
    Dim DeltaAux5Watts As Double = 25
    Dim SavedACVolts As Double = 0
    ''' <summary>
    ''' Volts deadband is in volts after the tenths scaling; 0.5 means a move of more than half a
    ''' volt, the same figure GetSetting writes as the default.
    ''' </summary>
    Dim DeltaACVolts As Double = 0.5

    ''' <summary>
    ''' Same Saved/Delta pairs for unit 2; its channels are named Ch3, Ch4 and Aux6 to Aux10 but sit
    ''' at the same packet offsets unit 1 uses for Ch1, Ch2 and Aux1 to Aux5.
    ''' </summary>
    Dim SavedCh3Watts As Double = 0D
    Dim DeltaCh3Watts As Double = 100
    Dim SavedCh3Amps As Double = 0
    Dim DeltaCh3Amps As Double = 5
    Dim SavedCh4Amps As Double = 0
    Dim DeltaCh4Amps As Double = 5
    Dim SavedCh4Watts As Double = 0
    Dim DeltaCh4Watts As Double = 100
    Dim SavedCh3PolarWatts As Double = 0
    Dim DeltaCh3PolarWatts As Double = 100
    Dim SavedCh4PolarWatts As Double = 0
    Dim DeltaCh4PolarWatts As Double = 100
    Dim SavedAux6Watts As Double = 0D
    Dim DeltaAux6Watts As Double = 25
    Dim SavedAux7Watts As Double = 0D
    Dim DeltaAux7Watts As Double = 25
    Dim SavedAux8Watts As Double = 0D
    Dim DeltaAux8Watts As Double = 25
    Dim SavedAux9Watts As Double = 0D
    Dim DeltaAux9Watts As Double = 25
    Dim SavedAux10Watts As Double = 0D
    Dim DeltaAux10Watts As Double = 25
    Dim SavedACVolts2 As Double = 0
    Dim DeltaACVolts2 As Double = 0.5

    ''' <summary>
    ''' Same pairs for unit 3, whose channels are Ch5, Ch6 and Aux11 to Aux15 at those same offsets.
    ''' </summary>
    Dim SavedCh5Watts As Double = 0D
    Dim DeltaCh5Watts As Double = 100
    Dim SavedCh5Amps As Double = 0
    Dim DeltaCh5Amps As Double = 5
    Dim SavedCh6Amps As Double = 0
    Dim DeltaCh6Amps As Double = 5
    Dim SavedCh6Watts As Double = 0
    Dim DeltaCh6Watts As Double = 100
    Dim SavedCh5PolarWatts As Double = 0
    Dim DeltaCh5PolarWatts As Double = 100
    Dim SavedCh6PolarWatts As Double = 0
    Dim DeltaCh6PolarWatts As Double = 100
    Dim SavedAux11Watts As Double = 0D
    Dim DeltaAux11Watts As Double = 25
    Dim SavedAux12Watts As Double = 0D
    Dim DeltaAux12Watts As Double = 25
    Dim SavedAux13Watts As Double = 0D
    Dim DeltaAux13Watts As Double = 25
    Dim SavedAux14Watts As Double = 0D
    Dim DeltaAux14Watts As Double = 25
    Dim SavedAux15Watts As Double = 0D
    Dim DeltaAux15Watts As Double = 25
    Dim SavedACVolts3 As Double = 0
    Dim DeltaACVolts3 As Double = 0.5

    ' Energy Monitoring Devices
    Dim SavedNetEnergy As Double
    ''' <summary>
    ''' Net, generated and total readings are computed after each unit 1 packet and also copied into
    ''' slots 26 to 28 of every hourly row, whatever unit that row came from.
    ''' </summary>
    Dim SavedGeneratedEnergy As Double
    Dim SavedTotalEnergy As Double
    ''' <summary>
    ''' Month-to-date kWh last posted to the Energy This Month device; DeltaEnergyThisMonth is its
    ''' kWh deadband, loaded from Triggers/EnergyThisMonth (default .05).
    ''' </summary>
    Dim SavedEnergyThisMonth As Double = 0D
    Dim DeltaEnergyThisMonth As Double = 0D

    ' EcmReceiver Variables
    Dim SequenceNumber As Long = 0
    ''' <summary>
    ''' Sequence number of the previous packet; it starts unset at 0, which makes the gap check skip
    ''' the first packet after the object is created.
    ''' </summary>
    Dim LastSequenceNumber As Long
    ''' <summary>
    ''' Running total of packets missing from the sequence since this object was created, posted to
    ''' the Dropped Packets device each time it grows.
    ''' </summary>
    Dim SequenceErrors As Long = 0

    ' Tabular Data 
    Public HourlyData As New SortedList(Of DateTime, Double())

    ' Packet Statistics
    Public PacketStats(9) As Long  ' 0-TotalPackets 1-CurrentQueueSize 2-MaxQueueSize 3-LastWatchdog 4-Dropped Packets 5-Ecm1Packets 6-Ecm2Packets 7-Ecm3Packets 8-Bad Packets 9-Bad ECM#
    ''' <summary>
    ''' Largest queue length seen at a timer tick; it only grows and is mirrored into
    ''' PacketStats(2).
    ''' </summary>
    Public MaxQcount As Integer = 0
    ''' <summary>
    ''' Row being built for HourlyData; ReDim gives it a fresh array for each row because the
    ''' SortedList keeps a reference to the array, not a copy.
    ''' </summary>
    Dim aDataPoint() As Double

    ''' <summary>
    ''' Previous packet text, kept only so a failed hourly Add can log it beside the current packet.
    ''' </summary>
    Dim LastP As String = ""

    ' Prevent Interface from Posting Excessive Data
    Dim LastSeconds1 As Double = 0
    ''' <summary>
    ''' LastSeconds1 to LastSeconds3 hold, per unit, the packet seconds counter of the last packet
    ''' that passed the refresh throttle in ProcessEcmPackets.
    ''' </summary>
    Dim LastSeconds2 As Double = 0
    Dim LastSeconds3 As Double = 0

    ''' <summary>
    ''' Each flag turns True on the first packet from its unit while SavePoints is on, and that
    ''' first packet clears HourlyData, so the table restarts once for each unit that begins
    ''' reporting.
    ''' </summary>
    Dim ReceivedEcm1Packets As Boolean = False
    Dim ReceivedEcm2Packets As Boolean = False
    Dim ReceivedEcm3Packets As Boolean = False
    ''' <summary>
    ''' Local address handed to the receiver: IPAddress.Any or the parsed
    ''' General/SelectedNetworkInterface setting, chosen in InitCommon.
    ''' </summary>
    Dim NetworkInterface As IPAddress
    ''' <summary>
    ''' Filled by LoadSettings; InitCommon reads the setting again directly rather than using this
    ''' field.
    ''' </summary>
    Dim SelectedNetworkInterface As String = "Any"

    ''' <summary>
    ''' Chart and stats page objects registered with the host in InitCommon next to this object's
    ''' own options link.
    ''' </summary>
    Dim aChartPage As New ChartPage
    Dim aStatsPage As New StatsPage

    ' Maximum values of the 5, 4 and 3 byte accumulators
    Friend cMax5 As Double = 1099511627775.0
    Friend cMax4 As Double = 4294967295.0
    Friend cMax3 As Double = 16777215.0

    ' Raw packet queue
    Friend PacketQ As System.Collections.Queue
    ''' <summary>
    ''' Thread-safe wrapper over PacketQ from Queue.Synchronized; the receiver is given this
    ''' wrapper, and CheckQueueForPackets also locks its SyncRoot so reading Count and calling
    ''' Dequeue happen as one step.
    ''' </summary>
    Friend SyncPacketQ As System.Collections.Queue
    ''' <summary>
    ''' 500 ms auto-reset timer driving CheckQueueForPackets; the handler stops it during its own
    ''' work so two ticks never run at once.
    ''' </summary>
    Friend Qtimer As System.Timers.Timer
    ''' <summary>
    ''' Queue length read at the start of the latest tick, before that tick's dequeue, so it
    ''' includes the packet being taken.
    ''' </summary>
    Friend Qcount As Integer = 0

    Private Const CA_X10 As Short = 1
    Private Const CA_IR As Short = 2
    ''' <summary>
    ''' CA_IO, value 4, is the flag Capabilities reports to the host.
    ''' </summary>
    Private Const CA_IO As Short = 4
    Private Const CA_THERM As Short = 16
    Private Const CA_MUSIC As Short = 32
    Private Const EV_TYPE_X10 As Short = 1
    Private Const EV_TYPE_LOG As Short = 2
    Private Const EV_TYPE_STATUS_CHANGE As Short = 4
    Private Const EV_TYPE_AUDIO As Short = 8
    Private Const EV_TYPE_X10_TRANSMIT As Short = 16
    Private Const EV_TYPE_CONFIG_CHANGE As Short = 32
    Private Const EV_TYPE_STRING_CHANGE As Short = 64

    Dim RAW_PAGE As Boolean
    Dim lPairs As Integer
    Dim tPair() As Pair

    ''' <summary>
    ''' Set by InitCommon right before Me is passed to hs.RegisterLinkEx, so they carry the options
    ''' page link, its text and its title at registration time.
    ''' </summary>
    Public link As String
    Public linktext As String
    Public page_title As String

    ''' <summary>
    ''' Handles the receiver's ReceiveError event by writing its text to the host log with a
    ''' tenEcmReceiver prefix; nothing else is done with the error.
    ''' </summary>
    Private Sub ProcessReceiveError(ByVal p As String) Handles EcmReceiver.ReceiveError
        hs.WriteLog(IFACE_NAME, "tenEcmReceiver: " & p)
    End Sub

    ''' <summary>
    ''' Returns how far a 5-byte watt-second accumulator advanced between two readings. If the
    ''' current reading is below the previous one the counter is treated as wrapped, and the
    ''' distance up to cMax5 plus the new reading is returned. Example: previous 1,000 and current
    ''' 5,000 give 4,000; previous cMax5 - 100 and current 50 give 150.
    ''' </summary>
    Private Function b5(ByVal CurrentAccumWattSecs As Double, ByVal PrevAccumWattSecs As Double) As Double
        ' The accumulator rolled over
        If CurrentAccumWattSecs < PrevAccumWattSecs Then
            Return cMax5 - PrevAccumWattSecs + CurrentAccumWattSecs
        Else
            Return CurrentAccumWattSecs - PrevAccumWattSecs
        End If
    End Function

    ''' <summary>
    ''' Timer handler that moves at most one packet per tick from the shared queue into
    ''' ProcessEcmPackets. It stops the timer first and restarts it at the end, so with the 500 ms
    ''' interval no more than two packets a second are processed and a backlog shows up as a growing
    ''' queue size. PacketStats slot 0 counts dequeued packets, slot 1 holds the size seen before
    ''' the dequeue and slot 2 the largest size so far.
    ''' </summary>
    Friend Sub CheckQueueForPackets(ByVal Source As Object, ByVal e As ElapsedEventArgs)
        Dim P As String = ""

        ' Disable the timer, which runs continuously for a fixed time interval (in milliseconds)
        Qtimer.Stop()
        ' Count and Dequeue run under the same lock so the receiver cannot change the queue
        ' between them; when the count is zero nothing is dequeued and P stays empty.
        SyncLock SyncPacketQ.SyncRoot
            Qcount = SyncPacketQ.Count

            If Qcount > 0 Then
                P = CStr(SyncPacketQ.Dequeue)
            End If
        End SyncLock

        ' Update Packet Statistics
        PacketStats(1) = Qcount
        ' Only a tick that actually took a packet counts it and tries to process it; empty ticks
        ' only refresh the size statistics.
        If Qcount > 0 Then
            PacketStats(0) += 1

            ' The flag is True only while ProcessEcmPackets runs, so this branch drops the packet
            ' if a tick starts while a previous call is still inside it; the log shows the
            ' packet's first 25 characters.
            If (CurrentlyProcessingPacket) Then
                hs.WriteLog(IFACE_NAME, "Packet Overrun, packet dropped: " & P.Substring(0, 25) & ".....")
            Else
                ' Set before and cleared after the call so that a tick overlapping it would take
                ' the drop branch above instead of processing two packets at once.
                CurrentlyProcessingPacket = True
                Call ProcessEcmPackets(P)
                CurrentlyProcessingPacket = False
            End If

        End If

        ' MaxQcount is never lowered in this class, so PacketStats(2) reports the peak queue size
        ' since the instance started.
        If Qcount > MaxQcount Then
            MaxQcount = Qcount
            PacketStats(2) = MaxQcount
        End If

        ' Logs the queue size on each tick while more than 20 packets are waiting, which makes a
        ' processing backlog visible in the log.
        If Qcount > 20 Then
            hs.WriteLog("tenHsEcm12xx", "Packet Queue Size:  " & Qcount.ToString)
        End If

        ' Re-enable the timer
        Qtimer.Start()
    End Sub

    ''' <summary>
    ''' Parses one packet by fixed character offsets; the comma split is used only to count fields.
    ''' Steps run in order: layout check, sequence-gap accounting, unit number and refresh throttle,
    ''' per-unit device updates through deadbands, then for unit 1 the monthly roll-over and the net
    ''' and total readings, then one hourly row. The Saved fields updated here persist across calls
    ''' and feed both later packets and the hourly rows. Any exception is caught at the end and
    ''' logged, abandoning the rest of that packet.
    ''' </summary>
    Private Sub ProcessEcmPackets(ByVal p As String)
        Dim energy As String
        Dim fromTime As String
        Dim toTime As String
        Dim MonthlyEnergy As Double

        Dim SavedEnergy As Integer
        Dim ch1AccumWattSecs As Double
        Dim ch1PolarAccumWattSecs As Double
        Dim ch2AccumWattSecs As Double
        Dim ch2PolarAccumWattSecs As Double
        Dim data() As String
        Dim Seconds As Double
        Dim IsNewValue As Boolean = False
        Dim FirstDayOfMonth As Integer
        Dim tmpDateTime, tmpDateTime2 As DateTime
        Dim Moment As Integer   ' Datalogger minute counter
        Dim TimeStr As DateTime

        Try
            data = p.Split(",")
            ' A packet is accepted only with exactly 27 comma-separated fields and 271 characters;
            ' every Substring offset below relies on that fixed layout, the last aux accumulator
            ' occupying characters 257 to 268.
            If data.Length <> 27 Or p.Length <> 271 Then
                hs.WriteLog(IFACE_NAME, "Invalid tenEcmServer Packet. Length=" & p.Length.ToString & "  # Values=" & data.Length.ToString)
                Exit Sub
            End If

            ' Extract and compare Sequence Number for Error Tracking
            SequenceNumber = CLng(p.Substring(3, 6))
            ' The sequence number is the six digits at offset 3. A value of 1 is logged as a
            ' sender restart and is also exempt from the gap check, so the jump back to 1 is not
            ' counted as a loss.
            If SequenceNumber = 1 Then hs.WriteLog(IFACE_NAME, "Detected tenEcmServer Restart")
            ' Gaps are counted only after a first packet has set LastSequenceNumber. Example: last
            ' 100 and this 104 mean 3 missing packets, added to SequenceErrors, the Dropped
            ' Packets device and PacketStats(4); a number lower than expected is only logged.
            If LastSequenceNumber > 0 And SequenceNumber <> 1 Then
                If (SequenceNumber <> LastSequenceNumber + 1) Then
                    If SequenceNumber > (LastSequenceNumber + 1) Then
                        SequenceErrors += SequenceNumber - LastSequenceNumber - 1
                        hs.SetDeviceValueByName(IFACE_NAME & " Dropped Packets", SequenceErrors)
                        hs.SetDeviceStringByName(IFACE_NAME & " Dropped Packets", SequenceErrors.ToString, True)
                        hs.WriteLog(IFACE_NAME, "Dropped " & (SequenceNumber - LastSequenceNumber - 1).ToString & " Packets")
                        PacketStats(4) += SequenceNumber - LastSequenceNumber - 1
                    Else
                        hs.WriteLog(IFACE_NAME, "Received Sequence Number smaller than expected")
                        hs.WriteLog(IFACE_NAME, "  Last:" & LastSequenceNumber.ToString & "  This:" & SequenceNumber.ToString)
                    End If

                End If
            End If
            ' Updated before any later exit, so packets rejected by the throttle or the unit check
            ' still advance the sequence and are not reported as drops.
            LastSequenceNumber = SequenceNumber

            ' Unit number from the first two characters; the sender's seconds counter is the ten
            ' characters at offset 134, converted implicitly from the string into a Double.
            SavedEcmNumber = CInt(p.Substring(0, 2))
            Seconds = p.Substring(134, 10)
            ' Per-unit throttle: a packet is ignored when its seconds counter is less than
            ' General/Refresh (default 10) ahead of the last accepted packet of the same unit.
            ' Example with Refresh 10 and last accepted 1,000: seconds 1,005 exits here, 1,010 is
            ' processed and becomes the new mark. Unit numbers other than 1 to 3 are counted in
            ' PacketStats(8), remembered in PacketStats(9) and dropped.
            Select Case SavedEcmNumber

                Case 1
                    ' Check to see if this is a refresh of the previous second. If yes, don't post the data to the screen.
                    If Seconds - LastSeconds1 < GetSetting("General", "Refresh") Then Exit Sub
                    LastSeconds1 = Seconds
                    PacketStats(5) += 1
                Case 2
                    ' Check to see if this is a refresh of the previous second. If yes, don't post the data to the screen.
                    If Seconds - LastSeconds2 < GetSetting("General", "Refresh") Then Exit Sub
                    LastSeconds2 = Seconds
                    PacketStats(6) += 1

                Case 3
                    ' Check to see if this is a refresh of the previous second. If yes, don't post the data to the screen.
                    If Seconds - LastSeconds3 < GetSetting("General", "Refresh") Then Exit Sub
                    LastSeconds3 = Seconds
                    PacketStats(7) += 1

                Case Else
                    PacketStats(8) += 1
                    PacketStats(9) = SavedEcmNumber
                    Exit Sub


            End Select
            ' Counts packets that passed both the unit check and the throttle. The packet
            ' timestamp is then read as month at offset 10, day at 12, year at 14 and hour, minute
            ' and second at 18, 20 and 22; it stamps the monthly totals, while hourly rows are
            ' keyed by the local clock.
            PacketStats(3) += 1

            ' Extract Timestamp of the current record before updating it
            tmpDateTime = New DateTime(p.Substring(14, 4), p.Substring(10, 2), p.Substring(12, 2), p.Substring(18, 2), p.Substring(20, 2), p.Substring(22, 2))


            ' Check the sensor that the energyX devices are supposed to be measuring
            '   If it is "0", just set them to zero.
            SavedEnergy = CInt(GetSetting("General", "GeneratedEnergy"))
            ' General/GeneratedEnergy picks which reading feeds the Generated Energy device: 1 to
            ' 6 select Ch1 to Ch6 and 7 to 21 select Aux1 to Aux15, each mirrored only when that
            ' reading passes its own deadband; 0 zeroes the device on each processed packet.
            If SavedEnergy = 0 Then
                hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", 0)
                hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(0, "#,0.") & " Watts", False)
            End If

            ' All three unit cases read the same offsets: watts at 34 and 43 (8 characters), volts
            ' at 52, amps at 57 and 64, polar watts at 71 and 80, aux watts at 89, 98, 107, 116
            ' and 125, seconds at 134, 14-digit accumulators at 145, 160, 175 and 190, and
            ' 12-digit aux accumulators at 205, 218, 231, 244 and 257.
            Select Case SavedEcmNumber
                Case 1
                    ' Deadband example with DeltaCh1Watts 100 and SavedCh1Watts 1,500: a reading
                    ' of 1,580 posts nothing and leaves the saved value at 1,500, so slow drift is
                    ' measured from the last posted value; 1,620 posts and becomes the new saved
                    ' value. The device value is the reading rounded by CInt, the string adds
                    ' thousands separators.
                    Dim NewCh1Watts As Double = p.Substring(34, 8)
                    If Math.Abs(NewCh1Watts - SavedCh1Watts) > DeltaCh1Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch1, CInt(NewCh1Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch1, Format(NewCh1Watts, "#,0.") & " Watts", False)
                        ' Generated Energy mirrors Ch1 only inside this deadband branch, so it
                        ' follows Ch1 in the same steps as the Ch1 device itself.
                        If SavedEnergy = 1 Then                    ' If generated energy is equal to CH1, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh1Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh1Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh1Watts = NewCh1Watts
                        ' The accumulator device gets whole kWh from h3 as its value while its
                        ' string keeps the raw watt-second digits; it is refreshed only when the
                        ' watts reading passes its deadband.
                        ch1AccumWattSecs = h3(p.Substring(145, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Watt-Secs Accum", ch1AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch1 Watt-Secs Accum", p.Substring(145, 14), True)
                    End If

                    ' Amps arrive in hundredths: the six digits 001234 become 12.34 A, posted as
                    ' value 12 through CInt and string 12.34 Amps. Amps changes do not set
                    ' IsNewValue.
                    Dim NewCh1Amps As Double = p.Substring(57, 6) * 0.01
                    If Math.Abs(NewCh1Amps - SavedCh1Amps) > DeltaCh1Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Amps", CInt(NewCh1Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch1 Amps", Format(NewCh1Amps, "#,0.00") & " Amps", False)
                        SavedCh1Amps = NewCh1Amps
                    End If

                    ' Polar watts have their own deadband and an accumulator at offset 175; this
                    ' device's value is read back later in the net calculation.
                    Dim NewCh1PolarWatts As Double = p.Substring(71, 8)
                    If Math.Abs(NewCh1PolarWatts - SavedCh1PolarWatts) > DeltaCh1PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Polar Watts", CInt(NewCh1PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch1 Polar Watts", Format(NewCh1PolarWatts, "#,0.") & " Watts", False)
                        SavedCh1PolarWatts = NewCh1PolarWatts
                        ch1PolarAccumWattSecs = h3(p.Substring(175, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch1 Polar Watt-Secs Accum", ch1PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch1 Polar Watt-Secs Accum", p.Substring(175, 14), True)
                    End If


                    ' Second channel of the unit: watts at offset 43 with its accumulator at 160;
                    ' GeneratedEnergy code 2 mirrors it.
                    Dim NewCh2Watts As Double = p.Substring(43, 8)
                    If Math.Abs(NewCh2Watts - SavedCh2Watts) > DeltaCh2Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch2, CInt(NewCh2Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch2, Format(NewCh2Watts, "#,0.") & " Watts", False)
                        If SavedEnergy = 2 Then                     ' If generated energy is equal to CH2, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh2Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh2Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh2Watts = NewCh2Watts
                        ch2AccumWattSecs = h3(p.Substring(160, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Watt-Secs Accum", ch2AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch2 Watt-Secs Accum", p.Substring(160, 14), True)
                    End If

                    ' Second channel amps sit at offset 64, scaled from hundredths like the first
                    ' channel.
                    Dim NewCh2Amps As Double = p.Substring(64, 6) * 0.01
                    If Math.Abs(NewCh2Amps - SavedCh2Amps) > DeltaCh2Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Amps", CInt(NewCh2Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch2 Amps", Format(NewCh2Amps, "#,0.00") & " Amps", False)
                        SavedCh2Amps = NewCh2Amps
                    End If

                    ' Second channel polar watts at 80 with accumulator at 190; this device value
                    ' enters the net calculation when NetEnergyCalc is 2 or 3.
                    Dim NewCh2PolarWatts As Double = p.Substring(80, 8)
                    If Math.Abs(NewCh2PolarWatts - SavedCh2PolarWatts) > DeltaCh2PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Polar Watts", CInt(NewCh2PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch2 Polar Watts", Format(NewCh2PolarWatts, "#,0.") & " Watts", False)
                        SavedCh2PolarWatts = NewCh2PolarWatts
                        ch2PolarAccumWattSecs = h3(p.Substring(190, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch2 Polar Watt-Secs Accum", ch2PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch2 Polar Watt-Secs Accum", p.Substring(190, 14), True)
                    End If

                    ' Aux channels follow the same pattern with a 12-digit accumulator;
                    ' GeneratedEnergy codes for Aux1 to Aux5 are 7 to 11.
                    Dim NewAux1Watts As Double = p.Substring(89, 8)
                    If Math.Abs(NewAux1Watts - SavedAux1Watts) > DeltaAux1Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux1, CInt(NewAux1Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux1, Format(NewAux1Watts, "#,0.") & " Watts", False)
                        SavedAux1Watts = NewAux1Watts
                        If SavedEnergy = 7 Then                    ' If generated energy is equal to CH7, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux1Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux1Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux1AccumWattSecs As Double = h3(p.Substring(205, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux1 Watt-Secs Accum", aux1AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux1 Watt-Secs Accum", p.Substring(205, 12), True)
                    End If

                    ' Aux2 to Aux5 step through the packet 9 characters apart for watts and 13
                    ' apart for accumulators, each with its own deadband and device.
                    Dim NewAux2Watts As Double = p.Substring(98, 8)
                    If Math.Abs(NewAux2Watts - SavedAux2Watts) > DeltaAux2Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux2, CInt(NewAux2Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux2, Format(NewAux2Watts, "#,0.") & " Watts", False)
                        SavedAux2Watts = NewAux2Watts
                        If SavedEnergy = 8 Then                    ' If generated energy is equal to CH8, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux2Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux2Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux2AccumWattSecs As Double = h3(p.Substring(218, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux2 Watt-Secs Accum", aux2AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux2 Watt-Secs Accum", p.Substring(218, 12), True)
                    End If

                    Dim NewAux3Watts As Double = p.Substring(107, 8)
                    If Math.Abs(NewAux3Watts - SavedAux3Watts) > DeltaAux3Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux3, CInt(NewAux3Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux3, Format(NewAux3Watts, "#,0.") & " Watts", False)
                        SavedAux3Watts = NewAux3Watts
                        If SavedEnergy = 9 Then                    ' If generated energy is equal to CH9, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux3Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux3Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux3AccumWattSecs As Double = h3(p.Substring(231, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux3 Watt-Secs Accum", aux3AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux3 Watt-Secs Accum", p.Substring(231, 12), True)
                    End If

                    Dim NewAux4Watts As Double = p.Substring(116, 8)
                    If Math.Abs(NewAux4Watts - SavedAux4Watts) > DeltaAux4Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux4, CInt(NewAux4Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux4, Format(NewAux4Watts, "#,0.") & " Watts", False)
                        SavedAux4Watts = NewAux4Watts
                        If SavedEnergy = 10 Then                    ' If generated energy is equal to CH10, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux4Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux4Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux4AccumWattSecs As Double = h3(p.Substring(244, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux4 Watt-Secs Accum", aux4AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux4 Watt-Secs Accum", p.Substring(244, 12), True)
                    End If

                    Dim NewAux5Watts As Double = p.Substring(125, 8)
                    If Math.Abs(NewAux5Watts - SavedAux5Watts) > DeltaAux5Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux5, CInt(NewAux5Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux5, Format(NewAux5Watts, "#,0.") & " Watts", False)
                        SavedAux5Watts = NewAux5Watts
                        If SavedEnergy = 11 Then                    ' If generated energy is equal to CH11, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux5Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux5Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux5AccumWattSecs As Double = h3(p.Substring(257, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux5 Watt-Secs Accum", aux5AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux5 Watt-Secs Accum", p.Substring(257, 12), True)
                    End If

                    ' Volts arrive in tenths: 1205 becomes 120.5 V; CInt rounds halves to even, so
                    ' the device value is 120 while the string shows 120.5 Volts.
                    Dim NewACVolts As Double = p.Substring(52, 4) * 0.1
                    If Math.Abs(NewACVolts - SavedACVolts) > DeltaACVolts Then
                        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 1", CInt(NewACVolts))
                        hs.SetDeviceStringByName(IFACE_NAME & " AC Volts ECM 1", Format(NewACVolts, "#,0.0") & " Volts", False)
                        SavedACVolts = NewACVolts
                    End If
                    ' IsNewValue is set only by the watt, polar watt and aux readings, so a packet
                    ' whose only changes are in amps or volts leaves this device untouched.
                    If IsNewValue Then           ' Only Save the Seconds Accum when we write new data
                        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 1", CLng(p.Substring(134, 10)))
                        hs.SetDeviceStringByName(IFACE_NAME & " Seconds Accum ECM 1", p.Substring(134, 10), True)
                    End If


                ' Unit 2 repeats the unit 1 logic against its own Saved/Delta fields and device
                ' names Ch3, Ch4 and Aux6 to Aux10; GeneratedEnergy codes 3, 4 and 12 to 16 apply
                ' here.
                Case 2
                    Dim NewCh3Watts As Double = p.Substring(34, 8)
                    If Math.Abs(NewCh3Watts - SavedCh3Watts) > DeltaCh3Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch3, CInt(NewCh3Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch3, Format(NewCh3Watts, "#,0.") & " Watts", False)
                        If SavedEnergy = 3 Then                     ' If generated energy is equal to CH3, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh3Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh3Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh3Watts = NewCh3Watts
                        Dim ch3AccumWattSecs As Double = h3(p.Substring(145, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Watt-Secs Accum", ch3AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch3 Watt-Secs Accum", p.Substring(145, 14), True)
                    End If

                    Dim NewCh3Amps As Double = p.Substring(57, 6) * 0.01
                    If Math.Abs(NewCh3Amps - SavedCh3Amps) > DeltaCh3Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Amps", CInt(NewCh3Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch3 Amps", Format(NewCh3Amps, "#,0.00") & " Amps", False)
                        SavedCh3Amps = NewCh3Amps
                    End If

                    Dim NewCh3PolarWatts As Double = p.Substring(71, 8)
                    If Math.Abs(NewCh3PolarWatts - SavedCh3PolarWatts) > DeltaCh3PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Polar Watts", CInt(NewCh3PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch3 Polar Watts", Format(NewCh3PolarWatts, "#,0.") & " Watts", False)
                        SavedCh3PolarWatts = NewCh3PolarWatts
                        Dim ch3PolarAccumWattSecs As Double = h3(p.Substring(175, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch3 Polar Watt-Secs Accum", ch3PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch3 Polar Watt-Secs Accum", p.Substring(175, 14), True)
                    End If

                    ' Ch4 takes the second-channel offsets 43, 64, 80, 160 and 190, as Ch2 does
                    ' for unit 1.
                    Dim NewCh4Watts As Double = p.Substring(43, 8)
                    If Math.Abs(NewCh4Watts - SavedCh4Watts) > DeltaCh4Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch4, CInt(NewCh4Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch4, Format(NewCh4Watts, "#,0.") & " Watts", False)
                        If SavedEnergy = 4 Then                     ' If generated energy is equal to CH4, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh4Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh4Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh4Watts = NewCh4Watts
                        Dim ch4AccumWattSecs As Double = h3(p.Substring(160, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Watt-Secs Accum", ch4AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch4 Watt-Secs Accum", p.Substring(160, 14), True)
                    End If

                    Dim NewCh4Amps As Double = p.Substring(64, 6) * 0.01
                    If Math.Abs(NewCh4Amps - SavedCh4Amps) > DeltaCh4Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Amps", CInt(NewCh4Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch4 Amps", Format(NewCh4Amps, "#,0.00") & " Amps", False)
                        SavedCh4Amps = NewCh4Amps
                    End If

                    Dim NewCh4PolarWatts As Double = p.Substring(80, 8)
                    If Math.Abs(NewCh4PolarWatts - SavedCh4PolarWatts) > DeltaCh4PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Polar Watts", CInt(NewCh4PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch4 Polar Watts", Format(NewCh4PolarWatts, "#,0.") & " Watts", False)
                        SavedCh4PolarWatts = NewCh4PolarWatts
                        Dim ch4PolarAccumWattSecs As Double = h3(p.Substring(190, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch4 Polar Watt-Secs Accum", ch4PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch4 Polar Watt-Secs Accum", p.Substring(190, 14), True)
                    End If

                    ' Aux6 to Aux10 read the same offsets as Aux1 to Aux5, with GeneratedEnergy
                    ' codes 12 to 16.
                    Dim NewAux6Watts As Double = p.Substring(89, 8)
                    If Math.Abs(NewAux6Watts - SavedAux6Watts) > DeltaAux6Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux6, CInt(NewAux6Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux6, Format(NewAux6Watts, "#,0.") & " Watts", False)
                        SavedAux6Watts = NewAux6Watts
                        If SavedEnergy = 12 Then                    ' If generated energy is equal to CH12, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux6Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux6Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux6AccumWattSecs As Double = h3(p.Substring(205, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux6 Watt-Secs Accum", aux6AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux6 Watt-Secs Accum", p.Substring(205, 12), True)
                    End If

                    Dim NewAux7Watts As Double = p.Substring(98, 8)
                    If Math.Abs(NewAux7Watts - SavedAux7Watts) > DeltaAux7Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux7, CInt(NewAux7Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux7, Format(NewAux7Watts, "#,0.") & " Watts", False)
                        SavedAux7Watts = NewAux7Watts
                        If SavedEnergy = 13 Then                    ' If generated energy is equal to CH13, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux7Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux7Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux7AccumWattSecs As Double = h3(p.Substring(218, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux7 Watt-Secs Accum", aux7AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux7 Watt-Secs Accum", p.Substring(218, 12), True)
                    End If

                    Dim NewAux8Watts As Double = p.Substring(107, 8)
                    If Math.Abs(NewAux8Watts - SavedAux8Watts) > DeltaAux8Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux8, CInt(NewAux8Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux8, Format(NewAux8Watts, "#,0.") & " Watts", False)
                        SavedAux8Watts = NewAux8Watts
                        If SavedEnergy = 14 Then                    ' If generated energy is equal to CH14, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux8Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux8Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux8AccumWattSecs As Double = h3(p.Substring(231, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux8 Watt-Secs Accum", aux8AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux8 Watt-Secs Accum", p.Substring(231, 12), True)
                    End If

                    Dim NewAux9Watts As Double = p.Substring(116, 8)
                    If Math.Abs(NewAux9Watts - SavedAux9Watts) > DeltaAux9Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux9, CInt(NewAux9Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux9, Format(NewAux9Watts, "#,0.") & " Watts", False)
                        SavedAux9Watts = NewAux9Watts
                        If SavedEnergy = 15 Then                    ' If generated energy is equal to CH15, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux9Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux9Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux9AccumWattSecs As Double = h3(p.Substring(244, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux9 Watt-Secs Accum", aux9AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux9 Watt-Secs Accum", p.Substring(244, 12), True)
                    End If

                    Dim NewAux10Watts As Double = p.Substring(125, 8)
                    If Math.Abs(NewAux10Watts - SavedAux10Watts) > DeltaAux10Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux10, CInt(NewAux10Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux10, Format(NewAux10Watts, "#,0.") & " Watts", False)
                        SavedAux10Watts = NewAux10Watts
                        If SavedEnergy = 16 Then                    ' If generated energy is equal to CH16, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux10Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux10Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux10AccumWattSecs As Double = h3(p.Substring(257, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux10 Watt-Secs Accum", aux10AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux10 Watt-Secs Accum", p.Substring(257, 12), True)
                    End If

                    Dim NewACVolts2 As Double = p.Substring(52, 4) * 0.1
                    If Math.Abs(NewACVolts2 - SavedACVolts2) > DeltaACVolts2 Then
                        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 2", CInt(NewACVolts2))
                        hs.SetDeviceStringByName(IFACE_NAME & " AC Volts ECM 2", Format(NewACVolts2, "#,0.0") & " Volts", False)
                        SavedACVolts2 = NewACVolts2
                    End If
                    ' Unit 2 has its own Seconds Accum ECM 2 device, touched only when one of its
                    ' watt readings posted in this packet.
                    If IsNewValue Then           ' Only Save the Seconds Accum when we write new data
                        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 2", CLng(p.Substring(134, 10)))
                        hs.SetDeviceStringByName(IFACE_NAME & " Seconds Accum ECM 2", p.Substring(134, 10), True)
                    End If

                ' Unit 3 maps to Ch5, Ch6 and Aux11 to Aux15, with GeneratedEnergy codes 5, 6 and
                ' 17 to 21, and writes its volts and seconds to the ECM 3 devices.
                Case 3
                    Dim NewCh5Watts As Double = p.Substring(34, 8)
                    If Math.Abs(NewCh5Watts - SavedCh5Watts) > DeltaCh5Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch5, CInt(NewCh5Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch5, Format(NewCh5Watts, "#,0.") & " Watts", False)
                        If SavedEnergy = 5 Then                     ' If generated energy is equal to CH5, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh5Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh5Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh5Watts = NewCh5Watts
                        Dim ch5AccumWattSecs As Double = h3(p.Substring(145, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Watt-Secs Accum", ch5AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch5 Watt-Secs Accum", p.Substring(145, 14), True)
                    End If

                    Dim NewCh5Amps As Double = p.Substring(57, 6) * 0.01
                    If Math.Abs(NewCh5Amps - SavedCh5Amps) > DeltaCh5Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Amps", CInt(NewCh5Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch5 Amps", Format(NewCh5Amps, "#,0.00") & " Amps", False)
                        SavedCh5Amps = NewCh5Amps
                    End If

                    Dim NewCh5PolarWatts As Double = p.Substring(71, 8)
                    If Math.Abs(NewCh5PolarWatts - SavedCh5PolarWatts) > DeltaCh5PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Polar Watts", CInt(NewCh5PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch5 Polar Watts", Format(NewCh5PolarWatts, "#,0.") & " Watts", False)
                        SavedCh5PolarWatts = NewCh5PolarWatts
                        Dim ch5PolarAccumWattSecs As Double = h3(p.Substring(175, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch5 Polar Watt-Secs Accum", ch5PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch5 Polar Watt-Secs Accum", p.Substring(175, 14), True)
                    End If

                    Dim NewCh6Watts As Double = p.Substring(43, 8)
                    If Math.Abs(NewCh6Watts - SavedCh6Watts) > DeltaCh6Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Ch6, CInt(NewCh6Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Ch6, Format(NewCh6Watts, "#,0.") & " Watts", False)
                        If SavedEnergy = 6 Then                     ' If generated energy is equal to CH6, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewCh6Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewCh6Watts, "#,0.") & " Watts", False)
                        End If
                        SavedCh6Watts = NewCh6Watts
                        Dim ch6AccumWattSecs As Double = h3(p.Substring(160, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Watt-Secs Accum", ch6AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch6 Watt-Secs Accum", p.Substring(160, 14), True)
                    End If

                    Dim NewCh6Amps As Double = p.Substring(64, 6) * 0.01
                    If Math.Abs(NewCh6Amps - SavedCh6Amps) > DeltaCh6Amps Then
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Amps", CInt(NewCh6Amps))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch6 Amps", Format(NewCh6Amps, "#,0.00") & " Amps", False)
                        SavedCh6Amps = NewCh6Amps
                    End If

                    Dim NewCh6PolarWatts As Double = p.Substring(80, 8)
                    If Math.Abs(NewCh6PolarWatts - SavedCh6PolarWatts) > DeltaCh6PolarWatts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Polar Watts", CInt(NewCh6PolarWatts))
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch6 Polar Watts", Format(NewCh6PolarWatts, "#,0.") & " Watts", False)
                        SavedCh6PolarWatts = NewCh6PolarWatts
                        Dim ch6PolarAccumWattSecs As Double = h3(p.Substring(190, 14))
                        hs.SetDeviceValueByName(IFACE_NAME & " Ch6 Polar Watt-Secs Accum", ch6PolarAccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Ch6 Polar Watt-Secs Accum", p.Substring(190, 14), True)
                    End If

                    Dim NewAux11Watts As Double = p.Substring(89, 8)
                    If Math.Abs(NewAux11Watts - SavedAux11Watts) > DeltaAux11Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux11, CInt(NewAux11Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux11, Format(NewAux11Watts, "#,0.") & " Watts", False)
                        SavedAux11Watts = NewAux11Watts
                        If SavedEnergy = 17 Then                    ' If generated energy is equal to CH17, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux11Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux11Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux11AccumWattSecs As Double = h3(p.Substring(205, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux11 Watt-Secs Accum", aux11AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux11 Watt-Secs Accum", p.Substring(205, 12), True)
                    End If

                    Dim NewAux12Watts As Double = p.Substring(98, 8)
                    If Math.Abs(NewAux12Watts - SavedAux12Watts) > DeltaAux12Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux12, CInt(NewAux12Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux12, Format(NewAux12Watts, "#,0.") & " Watts", False)
                        SavedAux12Watts = NewAux12Watts
                        If SavedEnergy = 18 Then                    ' If generated energy is equal to CH18, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux12Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux12Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux12AccumWattSecs As Double = h3(p.Substring(218, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux12 Watt-Secs Accum", aux12AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux12 Watt-Secs Accum", p.Substring(218, 12), True)
                    End If

                    Dim NewAux13Watts As Double = p.Substring(107, 8)
                    If Math.Abs(NewAux13Watts - SavedAux13Watts) > DeltaAux13Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux13, CInt(NewAux13Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux13, Format(NewAux13Watts, "#,0.") & " Watts", False)
                        SavedAux13Watts = NewAux13Watts
                        If SavedEnergy = 19 Then                    ' If generated energy is equal to CH19, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux13Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux13Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux13AccumWattSecs As Double = h3(p.Substring(231, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux13 Watt-Secs Accum", aux13AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux13 Watt-Secs Accum", p.Substring(231, 12), True)
                    End If

                    Dim NewAux14Watts As Double = p.Substring(116, 8)
                    If Math.Abs(NewAux14Watts - SavedAux14Watts) > DeltaAux14Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux14, CInt(NewAux14Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux14, Format(NewAux14Watts, "#,0.") & " Watts", False)
                        SavedAux14Watts = NewAux14Watts
                        If SavedEnergy = 20 Then                    ' If generated energy is equal to CH20, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux14Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux14Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux14AccumWattSecs As Double = h3(p.Substring(244, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux14 Watt-Secs Accum", aux14AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux14 Watt-Secs Accum", p.Substring(244, 12), True)
                    End If

                    Dim NewAux15Watts As Double = p.Substring(125, 8)
                    If Math.Abs(NewAux15Watts - SavedAux15Watts) > DeltaAux15Watts Then
                        IsNewValue = True
                        hs.SetDeviceValueByName(IFACE_NAME & " " & Aux15, CInt(NewAux15Watts))
                        hs.SetDeviceStringByName(IFACE_NAME & " " & Aux15, Format(NewAux15Watts, "#,0.") & " Watts", False)
                        SavedAux15Watts = NewAux15Watts
                        If SavedEnergy = 21 Then                    ' If generated energy is equal to CH21, use it.
                            hs.SetDeviceValueByName(IFACE_NAME & " Generated Energy", CInt(NewAux15Watts))
                            hs.SetDeviceStringByName(IFACE_NAME & " Generated Energy", Format(NewAux15Watts, "#,0.") & " Watts", False)
                        End If
                        Dim aux15AccumWattSecs As Double = h3(p.Substring(257, 12))
                        hs.SetDeviceValueByName(IFACE_NAME & " Aux15 Watt-Secs Accum", aux15AccumWattSecs)
                        hs.SetDeviceStringByName(IFACE_NAME & " Aux15 Watt-Secs Accum", p.Substring(257, 12), True)
                    End If

                    Dim NewACVolts3 As Double = p.Substring(52, 4) * 0.1
                    If Math.Abs(NewACVolts3 - SavedACVolts3) > DeltaACVolts3 Then
                        hs.SetDeviceValueByName(IFACE_NAME & " AC Volts ECM 3", CInt(NewACVolts3))
                        hs.SetDeviceStringByName(IFACE_NAME & " AC Volts ECM 3", Format(NewACVolts3, "#,0.0") & " Volts", False)
                        SavedACVolts3 = NewACVolts3
                    End If
                    If IsNewValue Then           ' Only Save the Seconds Accum when we write new data
                        hs.SetDeviceValueByName(IFACE_NAME & " Seconds Accum ECM 3", CLng(p.Substring(134, 10)))
                        hs.SetDeviceStringByName(IFACE_NAME & " Seconds Accum ECM 3", p.Substring(134, 10), True)
                    End If

                Case Else
                    hs.WriteLog(IFACE_NAME, "ECM Record: Bad ECM Number=" & SavedEcmNumber.ToString)
            End Select


            ' ====================================================================================================
            ' Update Monthly Energy Devices
            ' ====================================================================================================
            If SavedEcmNumber = 1 Then
                ' Monthly energy runs only for unit 1 packets, since only the Ch1 and Ch2
                ' accumulators enter it. Its own Try keeps a failure here from skipping the hourly
                ' row below.
                Try
                    ' ====================================================================================================
                    ' Process New Energy Calculation Code for This Month 
                    ' ====================================================================================================

                    ch1AccumWattSecs = p.Substring(145, 14)
                    ' Accumulators and seconds are re-read from the packet as Doubles, replacing
                    ' any kWh values h3 stored in these locals above; the INI file keeps raw
                    ' watt-seconds.
                    ch1PolarAccumWattSecs = p.Substring(175, 14)
                    ch2AccumWattSecs = p.Substring(160, 14)
                    ch2PolarAccumWattSecs = p.Substring(190, 14)
                    Seconds = p.Substring(134, 10)

                    ' A new baseline is taken when Restart is 1 or the stored FirstTime or
                    ' LastCh1WattSecs is shorter than two characters. GetSetting's defaults make
                    ' this true on a first run: Restart defaults to 1 and FirstTime to a single
                    ' space.
                    If GetSetting("ThisMonth", "Restart") = "1" Or GetSetting("ThisMonth", "FirstTime").Length < 2 Or GetSetting("ThisMonth", "LastCh1WattSecs").Length < 2 Then

                        ' First and Last values are both set from the current packet, so
                        ' month-to-date energy starts at zero; Restart is then cleared so the next
                        ' unit 1 packet takes the else branch. This branch posts no monthly
                        ' devices.
                        SaveSetting("ThisMonth", "FirstTime", Format(tmpDateTime, "yyyyMMddHHmmss"))
                        SaveSetting("ThisMonth", "FirstSeconds", Seconds.ToString)
                        SaveSetting("ThisMonth", "FirstCh1WattSecs", ch1AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "FirstCh1PolarWattSecs", ch1PolarAccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "FirstCh2WattSecs", ch2AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "FirstCh2PolarWattSecs", ch2PolarAccumWattSecs.ToString)

                        SaveSetting("ThisMonth", "LastTime", Format(tmpDateTime, "yyyyMMddHHmmss"))
                        SaveSetting("ThisMonth", "LastSeconds", Seconds.ToString)
                        SaveSetting("ThisMonth", "LastCh1WattSecs", ch1AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh2WattSecs", ch2AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh1PolarWattSecs", ch1PolarAccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh2PolarWattSecs", ch2PolarAccumWattSecs.ToString)

                        SaveSetting("ThisMonth", "Restart", "0")
                    Else
                        ' LastTime is the timestamp of the previous unit 1 packet in
                        ' yyyyMMddHHmmss form; h4 returns the current time if it cannot be parsed.
                        tmpDateTime2 = h4(GetSetting("ThisMonth", "LastTime"))
                        ' A new billing month starts on the first packet whose day equals
                        ' MonthlyEnergy/FirstDayOfMonth (default 1) while the previous packet's
                        ' day differed. Example: FirstDayOfMonth 1, previous day 31, current day 1
                        ' rolls over; the next packet on day 1 sees equal days and does not roll
                        ' again.
                        FirstDayOfMonth = CInt(GetSetting("MonthlyEnergy", "FirstDayOfMonth"))
                        ' Check to see if new month. Set values accordingly
                        If tmpDateTime2.Day <> tmpDateTime.Day And tmpDateTime.Day = FirstDayOfMonth Then
                            ' If the new day is equal to the set starting day of the month, save the accumulated values to LastMonth

                            SaveSetting("LastMonth", "FirstTime", GetSetting("ThisMonth", "FirstTime"))
                            ' The closing period is copied key by key from ThisMonth to LastMonth
                            ' before ThisMonth is reset below, so the LastMonth reads that follow
                            ' see the finished period.
                            SaveSetting("LastMonth", "FirstSeconds", GetSetting("ThisMonth", "FirstSeconds"))
                            SaveSetting("LastMonth", "FirstCh1WattSecs", GetSetting("ThisMonth", "FirstCh1WattSecs"))
                            SaveSetting("LastMonth", "FirstCh2WattSecs", GetSetting("ThisMonth", "FirstCh2WattSecs"))
                            SaveSetting("LastMonth", "FirstCh1PolarWattSecs", GetSetting("ThisMonth", "FirstCh1PolarWattSecs"))
                            SaveSetting("LastMonth", "FirstCh2PolarWattSecs", GetSetting("ThisMonth", "FirstCh2PolarWattSecs"))

                            SaveSetting("LastMonth", "LastTime", GetSetting("ThisMonth", "LastTime"))
                            SaveSetting("LastMonth", "LastSeconds", GetSetting("ThisMonth", "LastSeconds"))
                            SaveSetting("LastMonth", "LastCh1WattSecs", GetSetting("ThisMonth", "LastCh1WattSecs"))
                            SaveSetting("LastMonth", "LastCh2WattSecs", GetSetting("ThisMonth", "LastCh2WattSecs"))
                            SaveSetting("LastMonth", "LastCh1PolarWattSecs", GetSetting("ThisMonth", "LastCh1PolarWattSecs"))
                            SaveSetting("LastMonth", "LastCh2PolarWattSecs", GetSetting("ThisMonth", "LastCh2PolarWattSecs"))

                            ' NetEnergyCalc 1 uses Ch1, 2 uses Ch2 and 3 sums both; each channel
                            ' contributes its accumulator increase minus twice its polar
                            ' accumulator increase, with b5 handling wrap. Any other value leaves
                            ' MonthlyEnergy at zero.
                            Select Case CInt(GetSetting("General", "NetEnergyCalc"))
                                Case 1
                                    MonthlyEnergy = b5(CDbl(GetSetting("LastMonth", "LastCh1WattSecs")), CDbl(GetSetting("LastMonth", "FirstCh1WattSecs"))) _
                                                        - CDbl(2) * b5(CDbl(GetSetting("LastMonth", "LastCh1PolarWattSecs")), CDbl(GetSetting("LastMonth", "FirstCh1PolarWattSecs")))
                                Case 2
                                    MonthlyEnergy = b5(CDbl(GetSetting("LastMonth", "LastCh2WattSecs")), CDbl(GetSetting("LastMonth", "FirstCh2WattSecs"))) _
                                                       - CDbl(2) * b5(CDbl(GetSetting("LastMonth", "LastCh2PolarWattSecs")), CDbl(GetSetting("LastMonth", "FirstCh2PolarWattSecs")))
                                Case 3
                                    MonthlyEnergy = b5(CDbl(GetSetting("LastMonth", "LastCh1WattSecs")), CDbl(GetSetting("LastMonth", "FirstCh1WattSecs"))) _
                                                        - CDbl(2) * b5(CDbl(GetSetting("LastMonth", "LastCh1PolarWattSecs")), CDbl(GetSetting("LastMonth", "FirstCh1PolarWattSecs"))) _
                                                  + b5(CDbl(GetSetting("LastMonth", "LastCh2WattSecs")), CDbl(GetSetting("LastMonth", "FirstCh2WattSecs"))) _
                                                       - CDbl(2) * b5(CDbl(GetSetting("LastMonth", "LastCh2PolarWattSecs")), CDbl(GetSetting("LastMonth", "FirstCh2PolarWattSecs")))
                            End Select

                            ' Watt-seconds become kWh by dividing by 3,600,000. Example:
                            ' accumulator up 10,800,000 and polar up 1,800,000 give 10,800,000 -
                            ' 3,600,000 = 7,200,000 Ws, which is 2 kWh.
                            MonthlyEnergy /= CDbl(3.6 * 10 ^ 6)
                            hs.SetDeviceValueByName(IFACE_NAME & " Energy Last Month", CLng(MonthlyEnergy))
                            ' The device value is whole kWh from CLng; the string is HTML with the
                            ' kWh to three decimals followed by the period's from and to
                            ' timestamps on separate lines.
                            energy = Format(MonthlyEnergy, "#,0.000") & "&nbsp;KWH<br />"
                            fromTime = Format(h4(GetSetting("LastMonth", "FirstTime")), "MM/dd/yy HH:mm:ss")
                            toTime = Format(h4(GetSetting("LastMonth", "LastTime")), "MM/dd/yy HH:mm:ss")
                            energy &= "Fr:&nbsp;" & fromTime & "<br />To:&nbsp;" & toTime

                            hs.SetDeviceStringByName(IFACE_NAME & " Energy Last Month", energy, False)

                            ' Cost uses the calendar month of the closed period's FirstTime to
                            ' choose the bill period in EnergyCost; the value is whole dollars
                            ' through CLng and the string shows cents.
                            hs.SetDeviceValueByName(IFACE_NAME & " Cost Last Month", CLng(EnergyCost(h4(GetSetting("LastMonth", "FirstTime")).Month, MonthlyEnergy)))
                            hs.SetDeviceStringByName(IFACE_NAME & " Cost Last Month", Format(EnergyCost(h4(GetSetting("LastMonth", "FirstTime")).Month, MonthlyEnergy), "$0.00"), False)

                            ' Reset the start of new period in "ThisMonth"
                            SaveSetting("ThisMonth", "FirstTime", Format(tmpDateTime, "yyyyMMddHHmmss"))
                            ' ThisMonth restarts at the current packet, so the month-to-date
                            ' figure computed just below is zero for this packet.
                            SaveSetting("ThisMonth", "FirstSeconds", Seconds.ToString)
                            SaveSetting("ThisMonth", "FirstCh1WattSecs", ch1AccumWattSecs.ToString)
                            SaveSetting("ThisMonth", "FirstCh2WattSecs", ch2AccumWattSecs.ToString)
                            SaveSetting("ThisMonth", "FirstCh1PolarWattSecs", ch1PolarAccumWattSecs.ToString)
                            SaveSetting("ThisMonth", "FirstCh2PolarWattSecs", ch2PolarAccumWattSecs.ToString)

                        End If ' We have completed the start of a new period.

                        ' Save the End of Energy Period
                        SaveSetting("ThisMonth", "LastTime", Format(tmpDateTime, "yyyyMMddHHmmss"))
                        ' Last values move to the current packet on each unit 1 packet outside the
                        ' baseline branch; LastTime feeds the next packet's day comparison.
                        SaveSetting("ThisMonth", "LastSeconds", Seconds.ToString)
                        SaveSetting("ThisMonth", "LastCh1WattSecs", ch1AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh2WattSecs", ch2AccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh1PolarWattSecs", ch1PolarAccumWattSecs.ToString)
                        SaveSetting("ThisMonth", "LastCh2PolarWattSecs", ch2PolarAccumWattSecs.ToString)

                        ' Month-to-date energy compares the raw accumulators in this packet
                        ' against the stored ThisMonth First values, with the same channel choice
                        ' and formula as the last-month figure.
                        Select Case CInt(GetSetting("General", "NetEnergyCalc"))
                            Case 1
                                MonthlyEnergy = b5(CDbl(p.Substring(145, 14)), CDbl(GetSetting("ThisMonth", "FirstCh1WattSecs"))) _
                                                    - CDbl(2) * b5(CDbl(p.Substring(175, 14)), CDbl(GetSetting("ThisMonth", "FirstCh1PolarWattSecs")))
                            Case 2
                                MonthlyEnergy = b5(CDbl(p.Substring(160, 14)), CDbl(GetSetting("ThisMonth", "FirstCh2WattSecs"))) _
                                                    - CDbl(2) * b5(CDbl(p.Substring(190, 14)), CDbl(GetSetting("ThisMonth", "FirstCh2PolarWattSecs")))
                            Case 3
                                MonthlyEnergy = b5(CDbl(p.Substring(145, 14)), CDbl(GetSetting("ThisMonth", "FirstCh1WattSecs"))) _
                                                    - CDbl(2) * b5(CDbl(p.Substring(175, 14)), CDbl(GetSetting("ThisMonth", "FirstCh1PolarWattSecs"))) _
                                                    + b5(CDbl(p.Substring(160, 14)), CDbl(GetSetting("ThisMonth", "FirstCh2WattSecs"))) _
                                                    - CDbl(2) * b5(CDbl(p.Substring(190, 14)), CDbl(GetSetting("ThisMonth", "FirstCh2PolarWattSecs")))
                        End Select

                        MonthlyEnergy /= CDbl(3.6 * 10 ^ 6)

                        energy = Format(MonthlyEnergy, "#,0.000") & "&nbsp;KWH<br />"
                        fromTime = Format(h4(GetSetting("ThisMonth", "FirstTime")), "MM/dd/yy HH:mm:ss")
                        toTime = Format(h4(GetSetting("ThisMonth", "LastTime")), "MM/dd/yy HH:mm:ss")
                        energy &= "Fr:&nbsp;" & fromTime & "<br />To:&nbsp;" & toTime

                        ' Energy This Month and its cost are updated only when the kWh total moved
                        ' more than DeltaEnergyThisMonth from the last posted value. Example with
                        ' the default .05: 1.02 to 1.06 posts nothing, 1.02 to 1.08 posts.
                        If Math.Abs(MonthlyEnergy - SavedEnergyThisMonth) > DeltaEnergyThisMonth Then
                            hs.SetDeviceValueByName(IFACE_NAME & " Energy This Month", CLng(MonthlyEnergy))
                            hs.SetDeviceStringByName(IFACE_NAME & " Energy This Month", energy, True)
                            SavedEnergyThisMonth = MonthlyEnergy

                            hs.SetDeviceValueByName(IFACE_NAME & " Cost This Month", CLng(EnergyCost(h4(GetSetting("ThisMonth", "FirstTime")).Month, MonthlyEnergy)))
                            hs.SetDeviceStringByName(IFACE_NAME & " Cost This Month", Format(EnergyCost(h4(GetSetting("ThisMonth", "FirstTime")).Month, MonthlyEnergy), "$0.00"), False)
                        End If

                    End If


                    ' Calculate the Total and Net Energy Quantities
                    ' Net Energy Calculations are now made per-channel
                    Select Case CInt(GetSetting("General", "NetEnergyCalc"))
                        ' The net reading uses current device values, not this packet's fields, so
                        ' it reflects the last readings that passed their deadbands: Ch1 watts
                        ' minus twice Ch1 polar watts, the same for Ch2, or both summed. Example:
                        ' Ch1 3,000 W and polar 500 W give 2,000 W. This part runs in the baseline
                        ' branch as well.
                        Case 1
                            MonthlyEnergy = CDbl( _
                                                hs.DeviceValueByName(IFACE_NAME & " " & Ch1) - CDbl(2) * hs.DeviceValueByName(IFACE_NAME & " Ch1 Polar Watts"))
                        Case 2
                            MonthlyEnergy = CDbl( _
                                                hs.DeviceValueByName(IFACE_NAME & " " & Ch2) - CDbl(2) * hs.DeviceValueByName(IFACE_NAME & " Ch2 Polar Watts"))
                        Case 3
                            MonthlyEnergy = CDbl( _
                                                hs.DeviceValueByName(IFACE_NAME & " " & Ch1) - CDbl(2) * hs.DeviceValueByName(IFACE_NAME & " Ch1 Polar Watts")) _
                                                + CDbl( _
                                                hs.DeviceValueByName(IFACE_NAME & " " & Ch2) - CDbl(2) * hs.DeviceValueByName(IFACE_NAME & " Ch2 Polar Watts"))
                    End Select

                    ' Kept in SavedNetEnergy for the hourly rows and posted as whole watts.
                    SavedNetEnergy = MonthlyEnergy
                    hs.SetDeviceValueByName(IFACE_NAME & " Net Energy", CInt(SavedNetEnergy))
                    hs.SetDeviceStringByName(IFACE_NAME & " Net Energy", Format(SavedNetEnergy, "#,0.") & " Watts", False)

                    ' Get the generated energy number just set above
                    SavedGeneratedEnergy = (hs.DeviceValueByName(IFACE_NAME & " Generated Energy"))
                    ' Total is the Generated Energy device value plus the net reading; that device
                    ' may have been set by any unit, depending on the GeneratedEnergy code.
                    SavedTotalEnergy = SavedGeneratedEnergy + SavedNetEnergy
                    hs.SetDeviceValueByName(IFACE_NAME & " Total Energy", CInt(SavedTotalEnergy))
                    hs.SetDeviceStringByName(IFACE_NAME & " Total Energy", Format(SavedTotalEnergy, "#,0.") & " Watts", False)


                Catch ex As Exception
                    hs.WriteLog(IFACE_NAME, "Exception Updating Monthly Energy Devices")
                    hs.WriteLog(IFACE_NAME, ex.Message)
                End Try


            End If         ' If ecm = 1 then

            ' ========================================================================================================================================================
            ' Update Hourly Chart. Every other record that is different in one of the monitored values will get posted to the chart
            ' ========================================================================================================================================================
            If GetSetting("General", "SavePoints") = "1" Then

                ' Runs for each accepted packet from any unit while General/SavePoints is 1, the
                ' default. The first packet seen from each unit clears HourlyData once.
                Select Case SavedEcmNumber
                    Case 1
                        If ReceivedEcm1Packets = False Then
                            ReceivedEcm1Packets = True
                            HourlyData.Clear()
                        End If
                    Case 2
                        If ReceivedEcm2Packets = False Then
                            ReceivedEcm2Packets = True
                            HourlyData.Clear()
                        End If
                    Case 3
                        If ReceivedEcm3Packets = False Then
                            ReceivedEcm3Packets = True
                            HourlyData.Clear()
                        End If
                    Case Else
                        hs.WriteLog(IFACE_NAME, "ECM Record: Bad ECM Number=" & SavedEcmNumber.ToString)
                End Select

                ' ReDim allocates a new 42-slot array for each row; since the SortedList holds the
                ' array by reference, reusing one array would make every row show the latest
                ' values.
                ReDim aDataPoint(41)
                ' Slots 0, 13 and 29 all get the eight characters at offset 25 of this packet; the
                ' other slots copy the Saved fields of all three units, so a row mixes this
                ' packet's unit with the last posted values of the other two.
                aDataPoint(0) = p.Substring(25, 8)      ' set moment for this data point 0-7199
                aDataPoint(1) = SavedCh1Watts  ' set value for DataLogger 1-7199
                aDataPoint(2) = SavedCh1Amps
                aDataPoint(3) = SavedCh1PolarWatts
                aDataPoint(4) = SavedCh2Watts
                aDataPoint(5) = SavedCh2Amps
                aDataPoint(6) = SavedCh2PolarWatts
                aDataPoint(7) = SavedACVolts
                aDataPoint(8) = SavedAux1Watts
                aDataPoint(9) = SavedAux2Watts
                aDataPoint(10) = SavedAux3Watts
                aDataPoint(11) = SavedAux4Watts
                aDataPoint(12) = SavedAux5Watts

                ' Slots 14 to 25 hold unit 2's readings, 26 to 28 the net, generated and total
                ' readings set further down, and 30 to 41 unit 3's.
                aDataPoint(13) = p.Substring(25, 8)      ' set moment for this data point 0-7199
                aDataPoint(14) = SavedCh3Watts  ' set value for DataLogger 1-7199
                aDataPoint(15) = SavedCh3Amps
                aDataPoint(16) = SavedCh3PolarWatts
                aDataPoint(17) = SavedCh4Watts
                aDataPoint(18) = SavedCh4Amps
                aDataPoint(19) = SavedCh4PolarWatts
                aDataPoint(20) = SavedACVolts2
                aDataPoint(21) = SavedAux6Watts
                aDataPoint(22) = SavedAux7Watts
                aDataPoint(23) = SavedAux8Watts
                aDataPoint(24) = SavedAux9Watts
                aDataPoint(25) = SavedAux10Watts

                aDataPoint(29) = p.Substring(25, 8)      ' set moment for this data point 0-7199
                aDataPoint(30) = SavedCh5Watts  ' set value for DataLogger 1-7199
                aDataPoint(31) = SavedCh5Amps
                aDataPoint(32) = SavedCh5PolarWatts
                aDataPoint(33) = SavedCh6Watts
                aDataPoint(34) = SavedCh6Amps
                aDataPoint(35) = SavedCh6PolarWatts
                aDataPoint(36) = SavedACVolts3
                aDataPoint(37) = SavedAux11Watts
                aDataPoint(38) = SavedAux12Watts
                aDataPoint(39) = SavedAux13Watts
                aDataPoint(40) = SavedAux14Watts
                aDataPoint(41) = SavedAux15Watts

                aDataPoint(26) = SavedNetEnergy
                aDataPoint(27) = SavedGeneratedEnergy
                aDataPoint(28) = SavedTotalEnergy

                ' Rows are keyed by the local clock at processing time, not the packet timestamp;
                ' SortedList.Add throws on a duplicate key, and the catch logs the key with this
                ' and the previous packet and skips the row.
                TimeStr = Now()
                Try
                    HourlyData.Add(TimeStr, aDataPoint)
                Catch ex As Exception
                    hs.WriteLog(IFACE_NAME, "HourlyData.Add Exception: ")
                    hs.WriteLog(IFACE_NAME, ex.Message)
                    hs.WriteLog(IFACE_NAME, "    P: " & p)
                    hs.WriteLog(IFACE_NAME, "LastP: " & LastP)
                    hs.WriteLog(IFACE_NAME, "Key: " & Format(TimeStr, "MM/dd/yyyy hh:mm:ss:ffff"))
                End Try

                ' Delete the oldest data points to keep the SortedList < 24 hours
                Try
                    ' Removes the oldest rows while the first and last keys are more than 86,400
                    ' seconds apart. Example: keys from 09:00:00 on one day to 09:00:05 the next
                    ' span 86,405 seconds, so the oldest rows go until the span is 86,400 seconds
                    ' or less.
                    Do While DateDiff(DateInterval.Second, HourlyData.Keys(0), HourlyData.Keys(HourlyData.Keys.Count - 1)) > CLng(24 * 60 * 60)
                        HourlyData.RemoveAt(0)
                    Loop
                Catch ex As Exception
                    hs.WriteLog(IFACE_NAME, "Exception while removing data from HourlyData")
                    hs.WriteLog(IFACE_NAME, ex.Message)
                End Try

                ' Remembered only so a failing Add on a later packet can log it.
                LastP = p
            End If


        Catch ex As Exception
            ' Any exception in parsing or posting ends this packet; devices already updated keep
            ' their new values and Saved fields changed so far stay changed.
            hs.WriteLog(IFACE_NAME, "Exception during ECM Packet Processing")
            hs.WriteLog(IFACE_NAME, "  " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                hs.WriteLog(IFACE_NAME, "  " & ex.InnerException.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Converts a watt-second string to kWh by dividing by 3,600,000; CLng rounds to the nearest
    ''' whole number with halves to even. Example: 7,200,000 gives 2, and 5,400,000 (1.5 kWh) also
    ''' gives 2.
    ''' </summary>
    Private Function h3(ByVal s As String) As Long
        h3 = CLng(CDbl(s) / CDbl(3.6 * 10 ^ 6))
    End Function

    ''' <summary>
    ''' Parses a yyyyMMddHHmmss string into a DateTime, converting each part implicitly to an
    ''' integer. A parse failure, such as the single-space default GetSetting stores for unset
    ''' times, is logged and the current time is returned instead of the error.
    ''' </summary>
    Private Function h4(ByVal s As String) As DateTime
        Dim datestr As DateTime
        Try
            datestr = New DateTime(s.Substring(0, 4), s.Substring(4, 2), s.Substring(6, 2), s.Substring(8, 2), s.Substring(10, 2), s.Substring(12, 2))
            h4 = datestr
        Catch e As Exception
            hs.WriteLog("tenHsEcm12xx", "h4 Error trying to convert string date to a DateTime object")
            hs.WriteLog("tenHsEcm12xx", "  Error:" & e.Message)
            hs.WriteLog("tenHsEcm12xx", "  Input String:" & s)
            hs.WriteLog("tenHsEcm12xx", "  Returned:" & Now.ToString)
            h4 = Now
        End Try

    End Function

    ' ** BEGIN COMMON HSPI CODE **************************************************
    ' The following code should be reused in all HSPI projects 
    ' without modification to reduce development time.
    ' ******************************************************************************

    Public Function Capabilities() As Integer
        ' Reports CA_IO as the only capability flag.
        Return CA_IO
    End Function
    ''' <summary>
    ''' Returns IFACE_NAME, which also starts the name of each device this class posts to.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return IFACE_NAME
        End Get
    End Property
    ''' <summary>
    ''' Stores the host's callback object, obtains the hs interface through a late-bound GetHSIface
    ''' call and records InterfaceVersion. The other methods here write through hs, so this runs
    ''' before InitIO; if no interface comes back, a message box is shown instead.
    ''' </summary>
    Public Sub RegisterCallback(ByRef frm As Object)
        callback = frm
        hs = frm.GetHSIface
        If hs Is Nothing Then
            MsgBox("RegisterCallBack: Unable to access HS interface", MsgBoxStyle.Critical, IFACE_NAME)
        Else
            hs.WriteLog(IFACE_NAME, "Register callback completed")
            InterfaceVersion = hs.InterfaceVersion
        End If
    End Sub
    Public Function InterfaceStatus() As Short
        Return 0     ' ok or not_applicable
    End Function
    Public Function AccessLevel() As Short
        Return 1
    End Function
    Public ReadOnly Property SupportsHS2() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Device commands from the host are only written to the log with all their arguments; this
    ''' interface does not act on them.
    ''' </summary>
    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short, ByVal voice_command As String, ByVal host As String)
        hs.WriteLog(IFACE_NAME, "SetIOEx for " & housecode & devicecode & ", Cmd=" & command.ToString & ", Brt=" & brightness.ToString & ", D1/D2=" & data1.ToString & "/" & data2.ToString & ", Vcmd=" & voice_command & ", Host=" & host)
    End Sub

    ''' <summary>
    ''' Entry point that starts the interface. It returns an empty string at once if already
    ''' enabled; otherwise it loads settings, clears statistics, checks the stored version, calls
    ''' InitHW and, only when InitHW returns an empty string, builds the queue, timer and receiver
    ''' through InitCommon. InitHW's string is what InitIO returns.
    ''' </summary>
    Public Function InitIO(ByRef port As Integer) As String
        If gIOEnabled Then Return ""

        ' Cleared at each start.
        AlreadyDisplayedError = False

        ' Errors from registering the help link are swallowed so they cannot stop initialization.
        Try
            hs.RegisterHelpLink("http://www.ecm-plugin.example/help/tenHsEcm12xx", "tenHsEcm12xx Help", IFACE_NAME, 0)
        Catch ex As Exception

        End Try

        ' Settings load before InitCommon so UdpPort and every deadband are in place before the
        ' first packet arrives.
        LoadSettings()

        ' Clears all ten PacketStats slots.
        For x As Integer = 0 To 9
            PacketStats(x) = 0
        Next

        ' The stored and current versions are compared as Doubles; a missing General/Version comes
        ' back as 0, so a first run also takes the device-removal branch below.
        Dim versionLastRun As Double = GetSetting("General", "Version")
        Dim versionCurrent As Double = CDbl(Version)
        If versionLastRun <> versionCurrent Then
            hs.WriteLog(IFACE_NAME, "Version Last Run=" & versionLastRun.ToString & " Current Version=" & versionCurrent.ToString)
        End If
        ' The current version is saved before the comparison, so the next start compares against
        ' this version.
        SaveSetting("General", "Version", versionCurrent.ToString)
        If versionLastRun < 5.19 Then
            hs.WriteLog(IFACE_NAME, "Plugin upgrade requires that all old " & IFACE_NAME & " Devices be deleted.")
            RemoveAllPluginDevices(IFACE_NAME)
        End If

        ' ***** BEGIN PLUGIN CODE ******************************************************
        Dim returnMessage = InitHW(port)
        ' ***** END PLUGIN CODE ********************************************************

        If returnMessage = "" Then
            InitCommon()
        End If

        ' Reset the Dropped Packet Counter
        hs.SetDeviceValueByName(IFACE_NAME & " Dropped Packets", 0)
        ' The Dropped Packets device is zeroed at each start, while the SequenceErrors field keeps
        ' counting from its current value.
        hs.SetDeviceStringByName(IFACE_NAME & " Dropped Packets", "0", True)
        ' Marks the interface started; later InitIO calls return at the guard until ShutdownIO
        ' clears the flag.
        gIOEnabled = True
        Return returnMessage
    End Function

    ''' <summary>
    ''' Returns only the major and minor parts of the running assembly's file version, joined by a
    ''' dot.
    ''' </summary>
    Public Function Version() As String
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Return fvi.FileMajorPart & "." & fvi.FileMinorPart
    End Function

    ''' <summary>
    ''' Builds the packet pipeline: a queue wrapped by Queue.Synchronized, a 500 ms timer whose
    ''' Elapsed handler drains it, and a tenEcmReceive given the local address, UdpPort and the
    ''' wrapper. It then registers the options, config, chart and stats links. The timer starts
    ''' before the receiver is created; ticks on an empty queue only update statistics.
    ''' </summary>
    Private Sub InitCommon()    ' ** Common code shared by all HSPI
        ' Create a queue for the Raw Packets
        PacketQ = New System.Collections.Queue
        ' Both the receiver and the timer handler work through this wrapper, never through PacketQ
        ' directly.
        SyncPacketQ = System.Collections.Queue.Synchronized(PacketQ)

        ' System.Timers.Timer raises Elapsed on a thread-pool thread, which is why the queue is
        ' synchronized and CheckQueueForPackets locks SyncRoot.
        Qtimer = New System.Timers.Timer()
        Qtimer.Interval = 500
        Qtimer.AutoReset = True
        ' This AddHandler pairs with the RemoveHandler in ShutdownIO.
        AddHandler Qtimer.Elapsed, AddressOf CheckQueueForPackets
        Qtimer.Start()

        ' Any selects IPAddress.Any; any other value has to parse as an IP address, or
        ' IPAddress.Parse throws and InitCommon stops here.
        If GetSetting("General", "SelectedNetworkInterface") = "Any" Then
            NetworkInterface = System.Net.IPAddress.Any
        Else
            NetworkInterface = System.Net.IPAddress.Parse(GetSetting("General", "SelectedNetworkInterface"))
        End If

        ' This line sets the SyncPacketQ to the global Backlog Thread to service
        EcmReceiver = New tenEcmReceive(NetworkInterface, UdpPort, SyncPacketQ)
        ' Receive timeout in seconds from General/ReceiveTimeout, default 30.
        EcmReceiver.TimeOutSeconds = CInt(GetSetting("General", "ReceiveTimeout"))

        hs.WriteLog("tenHsEcm12xx", "Now Listening on UDP Port " & UdpPort.ToString)

        ' Set just before RegisterLinkEx(Me) so the options link carries this page name, link text
        ' and title.
        Me.link = "Options.aspx"
        Me.linktext = "ECM Options"
        Me.page_title = "ECM Options"
        ' RegisterLinkEx is called for this object, the chart page and the stats page, and
        ' RegisterConfigLink for this object, all under IFACE_NAME.
        hs.RegisterLinkEx(Me, IFACE_NAME)
        hs.RegisterConfigLink(Me, IFACE_NAME)
        hs.RegisterLinkEx(aChartPage, IFACE_NAME)
        hs.RegisterLinkEx(aStatsPage, IFACE_NAME)

    End Sub

    ''' <summary>
    ''' Stops packet processing: the timer is stopped and unhooked, then the receiver is told to
    ''' shut down, each checked for Nothing in case InitCommon never ran. Packets still in the queue
    ''' are left there, and gIOEnabled is cleared so InitIO will run again.
    ''' </summary>
    Public Sub ShutdownIO()
        If Qtimer IsNot Nothing Then
            Qtimer.Stop()
            RemoveHandler Qtimer.Elapsed, AddressOf CheckQueueForPackets
        End If
        If EcmReceiver IsNot Nothing Then
            EcmReceiver.ShutDown()
        End If
        ' Help links are unregistered and the help link registered again; errors from either call
        ' are ignored.
        Try
            hs.UnRegisterHelpLinks(IFACE_NAME, "")
            hs.RegisterHelpLink("http://www.ecm-plugin.example/help/tenHsEcm12xx", "tenHsEcm12xx Help", IFACE_NAME, 0)
        Catch ex As Exception

        End Try

        ' Cleared last, after the timer and receiver have been stopped.
        gIOEnabled = False
    End Sub

    ''' <summary>
    ''' These Supports flags return False, telling the host none of those optional UI features are
    ''' offered.
    ''' </summary>
    Public ReadOnly Property SupportsConfigDevice2() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SupportsConditionUI() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SupportsConditionHTML() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SupportsTriggerUI() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SupportsActionUI() As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SupportsExtendedButtons() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns a complete HTTP response as text whose body is only a head block with a zero-second
    ''' meta refresh to Options.aspx, so a request for this page lands on the options page.
    ''' </summary>
    Public Function GenPage(ByRef lnk As String) As String
        Dim stb As New StringBuilder
        Dim stbHead As New StringBuilder
        stbHead.Append("<HEAD>" & vbCrLf)
        stbHead.Append("<meta http-equiv=""refresh"" content=""0;url=tenHsEcm12xx/Options.aspx"">" & vbCrLf)
        stbHead.Append("</HEAD>" & vbCrLf)
        stb.Append("HTTP/1.0 200 OK" & vbCrLf)
        stb.Append("Server: Homeseer" & vbCrLf)
        stb.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
        stb.Append("Content-Type: text/html" & vbCrLf)
        stb.Append("Accept-Ranges: bytes" & vbCrLf)
        ' Content-Length is the character count of the head block, which equals its byte count
        ' because it is plain ASCII.
        stb.Append("Content-Length: " & stbHead.Length & vbCrLf & vbCrLf)
        stb.Append(stbHead.ToString)
        Return stb.ToString
    End Function

    ' ** END COMMON HSPI CODE ****************************************************

    ' ** BEGIN CUSTOM HSPI CODE **************************************************

    Public Sub LoadSettings()

        ' Reads each Delta field from the Triggers section, then the UDP port, interface and
        ' channel device names. Each read goes through GetSetting, so missing keys are written to
        ' the INI file with defaults, and some of those differ from the field initializers: amps
        ' default to 1.00 instead of 5 and aux watts to 50 instead of 25.
        DeltaACVolts = CDbl(GetSetting("Triggers", "AcVolts"))
        DeltaCh1Watts = CDbl(GetSetting("Triggers", "Ch1Watts"))
        DeltaCh1PolarWatts = CDbl(GetSetting("Triggers", "Ch1PolarWatts"))
        DeltaCh1Amps = CDbl(GetSetting("Triggers", "Ch1Amps"))
        DeltaCh2Watts = CDbl(GetSetting("Triggers", "Ch2Watts"))
        DeltaCh2PolarWatts = CDbl(GetSetting("Triggers", "Ch2PolarWatts"))
        DeltaCh2Amps = CDbl(GetSetting("Triggers", "Ch2Amps"))
        DeltaAux1Watts = CDbl(GetSetting("Triggers", "Aux1Watts"))
        DeltaAux2Watts = CDbl(GetSetting("Triggers", "Aux2Watts"))
        DeltaAux3Watts = CDbl(GetSetting("Triggers", "Aux3Watts"))
        DeltaAux4Watts = CDbl(GetSetting("Triggers", "Aux4Watts"))
        DeltaAux5Watts = CDbl(GetSetting("Triggers", "Aux5Watts"))
        DeltaEnergyThisMonth = CDbl(GetSetting("Triggers", "EnergyThisMonth"))

        DeltaACVolts2 = CDbl(GetSetting("Triggers", "AcVolts2"))
        DeltaCh3Watts = CDbl(GetSetting("Triggers", "Ch3Watts"))
        DeltaCh3PolarWatts = CDbl(GetSetting("Triggers", "Ch3PolarWatts"))
        DeltaCh3Amps = CDbl(GetSetting("Triggers", "Ch3Amps"))
        DeltaCh4Watts = CDbl(GetSetting("Triggers", "Ch4Watts"))
        DeltaCh4PolarWatts = CDbl(GetSetting("Triggers", "Ch4PolarWatts"))
        DeltaCh4Amps = CDbl(GetSetting("Triggers", "Ch4Amps"))
        DeltaAux6Watts = CDbl(GetSetting("Triggers", "Aux6Watts"))
        DeltaAux7Watts = CDbl(GetSetting("Triggers", "Aux7Watts"))
        DeltaAux8Watts = CDbl(GetSetting("Triggers", "Aux8Watts"))
        DeltaAux9Watts = CDbl(GetSetting("Triggers", "Aux9Watts"))
        DeltaAux10Watts = CDbl(GetSetting("Triggers", "Aux10Watts"))
        DeltaACVolts3 = CDbl(GetSetting("Triggers", "AcVolts3"))
        DeltaCh5Watts = CDbl(GetSetting("Triggers", "Ch5Watts"))
        DeltaCh5PolarWatts = CDbl(GetSetting("Triggers", "Ch5PolarWatts"))
        DeltaCh5Amps = CDbl(GetSetting("Triggers", "Ch5Amps"))
        DeltaCh6Watts = CDbl(GetSetting("Triggers", "Ch6Watts"))
        DeltaCh6PolarWatts = CDbl(GetSetting("Triggers", "Ch6PolarWatts"))
        DeltaCh6Amps = CDbl(GetSetting("Triggers", "Ch6Amps"))
        DeltaAux11Watts = CDbl(GetSetting("Triggers", "Aux11Watts"))
        DeltaAux12Watts = CDbl(GetSetting("Triggers", "Aux12Watts"))
        DeltaAux13Watts = CDbl(GetSetting("Triggers", "Aux13Watts"))
        DeltaAux14Watts = CDbl(GetSetting("Triggers", "Aux14Watts"))
        DeltaAux15Watts = CDbl(GetSetting("Triggers", "Aux15Watts"))

        ' UdpPort defaults to 3741 when unset.
        UdpPort = CInt(GetSetting("General", "UdpPort"))
        SelectedNetworkInterface = GetSetting("General", "SelectedNetworkInterface")

        ' Ch1 to Ch6 and Aux1 to Aux15 are the display names appended to IFACE_NAME to form the
        ' watt device names in ProcessEcmPackets and the net calculation; the other devices there
        ' use fixed names.
        Ch1 = GetSetting("DeviceNames", "Ch1")
        Ch2 = GetSetting("DeviceNames", "Ch2")
        Ch3 = GetSetting("DeviceNames", "Ch3")
        Ch4 = GetSetting("DeviceNames", "Ch4")
        Ch5 = GetSetting("DeviceNames", "Ch5")
        Ch6 = GetSetting("DeviceNames", "Ch6")
        Aux1 = GetSetting("DeviceNames", "Aux1")
        Aux2 = GetSetting("DeviceNames", "Aux2")
        Aux3 = GetSetting("DeviceNames", "Aux3")
        Aux4 = GetSetting("DeviceNames", "Aux4")
        Aux5 = GetSetting("DeviceNames", "Aux5")
        Aux6 = GetSetting("DeviceNames", "Aux6")
        Aux7 = GetSetting("DeviceNames", "Aux7")
        Aux8 = GetSetting("DeviceNames", "Aux8")
        Aux9 = GetSetting("DeviceNames", "Aux9")
        Aux10 = GetSetting("DeviceNames", "Aux10")
        Aux11 = GetSetting("DeviceNames", "Aux11")
        Aux12 = GetSetting("DeviceNames", "Aux12")
        Aux13 = GetSetting("DeviceNames", "Aux13")
        Aux14 = GetSetting("DeviceNames", "Aux14")
        Aux15 = GetSetting("DeviceNames", "Aux15")

        hs.WriteLog("tenHsEcm12xx", "Settings Loaded from Config\tenHsEcm12xx.ini")

    End Sub

    ''' <summary>
    ''' Writes one key to tenHsEcm12xx.ini through the host's INI API; GetSetting reads the same
    ''' file.
    ''' </summary>
    Public Sub SaveSetting(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        hs.SaveINISetting(Section, Key, Value, "tenHsEcm12xx.ini")
    End Sub

    ''' <summary>
    ''' Reads a key from the INI file, treating a stored empty string as missing. For a missing key
    ''' with a known default, the default is written back and returned, so the next read comes from
    ''' the file. Section and key are matched against the defaults case-insensitively; unknown pairs
    ''' are logged and return an empty string. Example: a fresh Triggers/Ch1Amps returns 1.00 and
    ''' stores it.
    ''' </summary>
    Public Function GetSetting(ByVal Section As String, ByVal Key As String) As String
        Dim tmpString As String
        Dim s As String
        Dim k As String
        Dim b, fix As String
        Dim l As String
        ' Get the string from the INI file
        tmpString = hs.GetINISetting(Section, Key, "", "tenHsEcm12xx.ini")

        ' If the key is found and the value set, return the value
        If tmpString <> "" Then
            Return tmpString
        End If


        ' ** If not set, load the defaults

        s = Section.ToUpper
        If s = "TRIGGERS" Then
            ' Triggers defaults: 0.5 V for volts, 100 W for channel and polar watts, 1.00 A for
            ' amps, 50 W for aux watts and .05 kWh for month-to-date energy.
            k = Key.ToUpper
            If k = "ACVOLTS" Then
                SaveSetting(Section, Key, "0.5")
                Return "0.5"
            ElseIf k = "CH1WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH1POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH1AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "CH2WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH2POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH2AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "AUX1WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX2WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX3WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX4WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX5WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "ACVOLTS2" Then
                SaveSetting(Section, Key, "0.5")
                Return "0.5"
            ElseIf k = "CH3WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH3POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH3AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "CH4WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH4POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH4AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "AUX6WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX7WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX8WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX9WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX10WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "ACVOLTS3" Then
                SaveSetting(Section, Key, "0.5")
                Return "0.5"
            ElseIf k = "CH5WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH5POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH5AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "CH6WATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH6POLARWATTS" Then
                SaveSetting(Section, Key, "100")
                Return "100"
            ElseIf k = "CH6AMPS" Then
                SaveSetting(Section, Key, "1.00")
                Return "1.00"
            ElseIf k = "AUX11WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX12WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX13WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX14WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "AUX15WATTS" Then
                SaveSetting(Section, Key, "50")
                Return "50"
            ElseIf k = "ENERGYTHISMONTH" Then
                SaveSetting(Section, Key, ".05")
                Return ".05"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If
        ElseIf s = "GENERAL" Then

            ' General defaults: port 3741, a 10-second refresh throttle, hourly rows on, any
            ' interface, a 30-second receive timeout, chart refresh 10, net calculation on Ch1, no
            ' generated-energy channel and version 0.
            k = Key.ToUpper
            If k = "UDPPORT" Then
                SaveSetting(Section, Key, "3741")
                Return "3741"
            ElseIf k = "REFRESH" Then
                SaveSetting(Section, Key, "10")
                Return "10"
            ElseIf k = "SAVEPOINTS" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            ElseIf k = "SELECTEDNETWORKINTERFACE" Then
                SaveSetting(Section, Key, "Any")
                Return "Any"
            ElseIf k = "RECEIVETIMEOUT" Then
                SaveSetting(Section, Key, "30")
                Return ("30")
            ElseIf k = "CHARTREFRESHRATE" Then
                SaveSetting(Section, Key, "10")
                Return ("10")
            ElseIf k = "NETENERGYCALC" Then
                SaveSetting(Section, Key, "1")
                Return ("1")
            ElseIf k = "GENERATEDENERGY" Then
                SaveSetting(Section, Key, "0")
                Return ("0")
            ElseIf k = "VERSION" Then
                SaveSetting(Section, Key, "0")
                Return ("0")
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If

        ElseIf s = "DEVICENAMES" Then
            ' Device name defaults are the channel name followed by Watts, as in Ch1 Watts.
            fix = Key.ToUpper
            If fix = "CH1" Then
                SaveSetting(Section, Key, "Ch1 Watts")
                Return "Ch1 Watts"
            ElseIf fix = "CH2" Then
                SaveSetting(Section, Key, "Ch2 Watts")
                Return "Ch2 Watts"
            ElseIf fix = "AUX1" Then
                SaveSetting(Section, Key, "Aux1 Watts")
                Return "Aux1 Watts"
            ElseIf fix = "AUX2" Then
                SaveSetting(Section, Key, "Aux2 Watts")
                Return "Aux2 Watts"
            ElseIf fix = "AUX3" Then
                SaveSetting(Section, Key, "Aux3 Watts")
                Return "Aux3 Watts"
            ElseIf fix = "AUX4" Then
                SaveSetting(Section, Key, "Aux4 Watts")
                Return "Aux4 Watts"
            ElseIf fix = "AUX5" Then
                SaveSetting(Section, Key, "Aux5 Watts")
                Return "Aux5 Watts"
            ElseIf fix = "CH3" Then
                SaveSetting(Section, Key, "Ch3 Watts")
                Return "Ch3 Watts"
            ElseIf fix = "CH4" Then
                SaveSetting(Section, Key, "Ch4 Watts")
                Return "Ch4 Watts"
            ElseIf fix = "AUX6" Then
                SaveSetting(Section, Key, "Aux6 Watts")
                Return "Aux6 Watts"
            ElseIf fix = "AUX7" Then
                SaveSetting(Section, Key, "Aux7 Watts")
                Return "Aux7 Watts"
            ElseIf fix = "AUX8" Then
                SaveSetting(Section, Key, "Aux8 Watts")
                Return "Aux8 Watts"
            ElseIf fix = "AUX9" Then
                SaveSetting(Section, Key, "Aux9 Watts")
                Return "Aux9 Watts"
            ElseIf fix = "AUX10" Then
                SaveSetting(Section, Key, "Aux10 Watts")
                Return "Aux10 Watts"
            ElseIf fix = "CH5" Then
                SaveSetting(Section, Key, "Ch5 Watts")
                Return "Ch5 Watts"
            ElseIf fix = "CH6" Then
                SaveSetting(Section, Key, "Ch6 Watts")
                Return "Ch6 Watts"
            ElseIf fix = "AUX11" Then
                SaveSetting(Section, Key, "Aux11 Watts")
                Return "Aux11 Watts"
            ElseIf fix = "AUX12" Then
                SaveSetting(Section, Key, "Aux12 Watts")
                Return "Aux12 Watts"
            ElseIf fix = "AUX13" Then
                SaveSetting(Section, Key, "Aux13 Watts")
                Return "Aux13 Watts"
            ElseIf fix = "AUX14" Then
                SaveSetting(Section, Key, "Aux14 Watts")
                Return "Aux14 Watts"
            ElseIf fix = "AUX15" Then
                SaveSetting(Section, Key, "Aux15 Watts")
                Return "Aux15 Watts"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If

        ElseIf s = "CHARTS" Then
            ' Chart defaults turn LINE1 on and LINE2 to LINE12 off.
            fix = Key.ToUpper
            If fix = "LINE1" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            ElseIf fix = "LINE2" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE3" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE4" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE5" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE6" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE7" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE8" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE9" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE10" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE11" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "LINE12" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf fix = "REFRESH" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If


        ElseIf s = "MONTHLYENERGY" Then
            ' FirstDayOfMonth defaults to 1, the day on which ProcessEcmPackets starts a new
            ' billing month.
            l = Key.ToUpper
            If l = "CHANNEL" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTDAYOFMONTH" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If


        ElseIf s = "THISMONTH" Then
            ' ThisMonth defaults make the baseline branch fire: Restart 1, times a single space
            ' (too short for the two-character check) and counters 0.
            l = Key.ToUpper
            If l = "RESTART" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            ElseIf l = "FIRSTTIME" Then
                SaveSetting(Section, Key, " ")
                Return " "
            ElseIf l = "FIRSTSECONDS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH1WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH1POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH2WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH2POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTTIME" Then
                SaveSetting(Section, Key, " ")
                Return " "
            ElseIf l = "LASTSECONDS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH1WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH1POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH2WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH2POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If

        ElseIf s = "LASTMONTH" Then
            ' LastMonth keys mirror ThisMonth's; the month roll-over writes them before reading
            ' them back.
            l = Key.ToUpper
            If l = "RESTART" Then
                SaveSetting(Section, Key, "1")
                Return "1"
            ElseIf l = "FIRSTTIME" Then
                SaveSetting(Section, Key, " ")
                Return " "
            ElseIf l = "FIRSTSECONDS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH1WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH1POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH2WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "FIRSTCH2POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTTIME" Then
                SaveSetting(Section, Key, " ")
                Return " "
            ElseIf l = "LASTSECONDS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH1WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH1POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH2WATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            ElseIf l = "LASTCH2POLARWATTSECS" Then
                SaveSetting(Section, Key, "0")
                Return "0"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If

        ElseIf s = "BILLPERIOD1" Then
            ' Months holds one 0 or 1 character per month, January first, and EnergyCost reads
            ' character Month - 1; the other keys are the fixed charge in dollars, tier limits in
            ' kWh and tier prices in cents.
            b = Key.ToUpper
            If b = "MONTHS" Then
                SaveSetting(Section, Key, "111110000111")
                Return "111110000111"
            ElseIf b = "FIXED" Then
                SaveSetting(Section, Key, "7.25")
                Return "7.25"
            ElseIf b = "KWH1" Then
                SaveSetting(Section, Key, "750")
                Return "750"
            ElseIf b = "KWH2" Then
                SaveSetting(Section, Key, "5000")
                Return "5000"
            ElseIf b = "KWH3" Then
                SaveSetting(Section, Key, "20000")
                Return "20000"
            ElseIf b = "CENTS1" Then
                SaveSetting(Section, Key, "6.12")
                Return "6.12"
            ElseIf b = "CENTS2" Then
                SaveSetting(Section, Key, "4.12")
                Return "4.12"
            ElseIf b = "CENTS3" Then
                SaveSetting(Section, Key, "4.12")
                Return "4.12"
            Else
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If

            ' BillPeriod2 Settings
        Else
            ' BillPeriod2's default month flags are the complement of BillPeriod1's, so each month
            ' maps to exactly one period by default, here priced at a flat 8.63 cents.
            If s = "BILLPERIOD2" Then
                b = Key.ToUpper
                If b = "MONTHS" Then
                    SaveSetting(Section, Key, "000001111000")
                    Return "000001111000"
                ElseIf b = "FIXED" Then
                    SaveSetting(Section, Key, "7.25")
                    Return "7.25"
                ElseIf b = "KWH1" Then
                    SaveSetting(Section, Key, "750")
                    Return "750"
                ElseIf b = "KWH2" Then
                    SaveSetting(Section, Key, "5000")
                    Return "5000"
                ElseIf b = "KWH3" Then
                    SaveSetting(Section, Key, "20000")
                    Return "20000"
                ElseIf b = "CENTS1" Then
                    SaveSetting(Section, Key, "8.63")
                    Return "8.63"
                ElseIf b = "CENTS2" Then
                    SaveSetting(Section, Key, "8.63")
                    Return "8.63"
                ElseIf b = "CENTS3" Then
                    SaveSetting(Section, Key, "8.63")
                    Return "8.63"
                Else
                    hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                    Return ""
                End If

            Else
                ' Any section not listed above is logged and yields an empty string.
                hs.WriteLog(IFACE_NAME, "Invalid GetSetting Parms: " & Section & "/" & Key)
                Return ""
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns the bill in dollars for a kWh total in a month numbered 1 to 12. BillPeriod1 applies
    ''' if its Months flag for that month is not 0, else BillPeriod2, and 0 is returned when neither
    ''' flags the month. Cost is tiered: kWh up to Kwh1 at Cents1, the part up to Kwh2 at Cents2,
    ''' the rest at Cents3, plus the Fixed dollar charge.
    ''' </summary>
    Public Function EnergyCost(ByVal Month As Integer, ByVal KWHs As Double) As Double
        Dim BillPeriod As String = "BillPeriod1"
        Dim Cents1, Cents2, Cents3, Fixed, Kwh1, Kwh2, Kwh3 As Double

        ' Month is 1-based, so its flag is character Month - 1; Month 6 checks index 5.
        If GetSetting(BillPeriod, "Months").Substring(Month - 1, 1) = "0" Then
            BillPeriod = "BillPeriod2"
            If GetSetting(BillPeriod, "Months").Substring(Month - 1, 1) = "0" Then
                Return 0
            End If
        End If

        ' Limits and prices come from whichever period was selected above, each through GetSetting
        ' and its defaults.
        Kwh1 = CDbl(GetSetting(BillPeriod, "Kwh1"))
        Kwh2 = CDbl(GetSetting(BillPeriod, "Kwh2"))
        Kwh3 = CDbl(GetSetting(BillPeriod, "Kwh3"))

        Cents1 = CDbl(GetSetting(BillPeriod, "Cents1"))
        Cents2 = CDbl(GetSetting(BillPeriod, "Cents2"))
        Cents3 = CDbl(GetSetting(BillPeriod, "Cents3"))

        Fixed = CDbl(GetSetting(BillPeriod, "Fixed"))

        ' Tier limits are inclusive: exactly Kwh1 kWh stays in tier one. With BillPeriod1 defaults
        ' (Kwh1 750, Cents1 6.12, Cents2 4.12, Fixed 7.25), 1,000 kWh gives 750 × 6.12 = 4,590
        ' plus 250 × 4.12 = 1,030 plus 725 cents, so 6,345 cents or 63.45 dollars. A negative kWh
        ' total falls in tier one and lowers the bill below the fixed charge.
        If Kwh1 - KWHs >= 0 Then
            ' KWHs all fall in the first tier
            EnergyCost = (KWHs * Cents1 + (Fixed * 100)) / 100
        ElseIf Kwh2 - KWHs >= 0 Then
            ' KWHs fall in the second tier
            EnergyCost = (Kwh1 * Cents1 + (KWHs - Kwh1) * Cents2 + (Fixed * 100)) / 100
        Else
            ' KWHs fall in the third tier
            EnergyCost = (Kwh1 * Cents1 + (Kwh2 - Kwh1) * Cents2 + (KWHs - Kwh2) * Cents3 + (Fixed * 100)) / 100
        End If


    End Function
End Class

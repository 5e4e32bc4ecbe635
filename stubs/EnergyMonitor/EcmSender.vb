' Stand-in for an energy monitor (two main channels, five aux channels, line voltage) as the
' relay program broadcasts it: each reading goes out as one ASCII UDP datagram of exactly 271
' characters, 27 comma-separated fixed-width fields:
'   ECM number (2), sequence (6), time MMddyyyyHHmmss (14), moment (8), Ch1 watts (8),
'   Ch2 watts (8), volts in tenths (4), Ch1 amps in hundredths (6), Ch2 amps (6),
'   Ch1 polar watts (8), Ch2 polar watts (8), Aux1-5 watts (8 each), seconds counter (10),
'   Ch1 watt-seconds (14), Ch2 watt-seconds (14), Ch1 polar watt-seconds (14),
'   Ch2 polar watt-seconds (14), Aux1-5 watt-seconds (12 each), flag (1).
' The sequence number counts every packet sent (1 after a start); the seconds counter and the
' watt-second accumulators advance by SecondsPerPacket on each reading.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class EcmSender
    Implements IDisposable

    ''' <summary>The state of one monitor: the readings set by the caller and its counters.</summary>
    Public Class Monitor
        Public Watts1 As Double
        Public Watts2 As Double
        Public Volts As Double = 120
        Public PolarWatts1 As Double
        Public PolarWatts2 As Double
        Public AuxWatts(4) As Double
        Public Seconds As Long
        Public Moment As Long
        Public WattSecs1 As Double
        Public WattSecs2 As Double
        Public PolarWattSecs1 As Double
        Public PolarWattSecs2 As Double
        Public AuxWattSecs(4) As Double
    End Class

    Private ReadOnly mClient As New UdpClient
    Private ReadOnly mTarget As IPEndPoint
    Private ReadOnly mMonitors As New Dictionary(Of Integer, Monitor)
    Private mSequence As Long

    ''' <summary>How far the monitor's seconds counter advances per reading.</summary>
    Public SecondsPerPacket As Integer = 10

    Public Sub New(ByVal port As Integer)
        Me.New("127.0.0.1", port)
    End Sub

    Public Sub New(ByVal host As String, ByVal port As Integer)
        mTarget = New IPEndPoint(IPAddress.Parse(host), port)
    End Sub

    ''' <summary>Monitor number ecm (1 to 3; other numbers are sent as they are).</summary>
    Public Function Ecm(ByVal number As Integer) As Monitor
        Dim m As Monitor = Nothing
        If Not mMonitors.TryGetValue(number, m) Then
            m = New Monitor
            mMonitors(number) = m
        End If
        Return m
    End Function

    ''' <summary>Advances the monitor's counters by one reading and returns its packet.</summary>
    Public Function NextPacket(ByVal number As Integer) As String
        Dim m As Monitor = Ecm(number)
        mSequence += 1
        If mSequence > 999999 Then mSequence = 1
        m.Seconds += SecondsPerPacket
        m.Moment += 1
        m.WattSecs1 += Math.Abs(m.Watts1) * SecondsPerPacket
        m.WattSecs2 += Math.Abs(m.Watts2) * SecondsPerPacket
        m.PolarWattSecs1 += Math.Abs(m.PolarWatts1) * SecondsPerPacket
        m.PolarWattSecs2 += Math.Abs(m.PolarWatts2) * SecondsPerPacket
        For i As Integer = 0 To 4
            m.AuxWattSecs(i) += Math.Abs(m.AuxWatts(i)) * SecondsPerPacket
        Next
        Return Format(number, m, mSequence, Now)
    End Function

    ''' <summary>The packet of monitor m with this sequence number and time (no counter changes).</summary>
    Public Shared Function Format(ByVal number As Integer, ByVal m As Monitor, ByVal sequence As Long, ByVal time As Date) As String
        Dim f As New List(Of String)
        f.Add(Num(number, 2))
        f.Add(Num(sequence, 6))
        f.Add(time.ToString("MMddyyyyHHmmss", CultureInfo.InvariantCulture))
        f.Add(Num(m.Moment, 8))
        f.Add(Num(m.Watts1, 8))
        f.Add(Num(m.Watts2, 8))
        f.Add(Num(m.Volts * 10, 4))
        f.Add(Num(AmpsOf(m.Watts1, m.Volts) * 100, 6))
        f.Add(Num(AmpsOf(m.Watts2, m.Volts) * 100, 6))
        f.Add(Num(m.PolarWatts1, 8))
        f.Add(Num(m.PolarWatts2, 8))
        For i As Integer = 0 To 4
            f.Add(Num(m.AuxWatts(i), 8))
        Next
        f.Add(Num(m.Seconds, 10))
        f.Add(Num(m.WattSecs1, 14))
        f.Add(Num(m.WattSecs2, 14))
        f.Add(Num(m.PolarWattSecs1, 14))
        f.Add(Num(m.PolarWattSecs2, 14))
        For i As Integer = 0 To 4
            f.Add(Num(m.AuxWattSecs(i), 12))
        Next
        f.Add("0")
        Return String.Join(",", f)
    End Function

    Private Shared Function AmpsOf(ByVal watts As Double, ByVal volts As Double) As Double
        If volts <= 0 Then Return 0
        Return Math.Abs(watts) / volts
    End Function

    ''' <summary>A whole number, zero-padded to width (the largest that fits when it is too big).</summary>
    Private Shared Function Num(ByVal v As Double, ByVal width As Integer) As String
        Dim n As Long = CLng(Math.Round(Math.Abs(v)))
        Dim max As Long = CLng(10 ^ width) - 1
        If n > max Then n = max
        Return n.ToString(New String("0"c, width), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Sends the next reading of monitor number; returns the packet sent.</summary>
    Public Function Send(ByVal number As Integer) As String
        Dim p As String = NextPacket(number)
        SendRaw(p)
        Return p
    End Function

    ''' <summary>Sends any text as one datagram (also malformed packets).</summary>
    Public Sub SendRaw(ByVal packet As String)
        Dim b() As Byte = Encoding.ASCII.GetBytes(packet)
        mClient.Send(b, b.Length, mTarget)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub

End Class

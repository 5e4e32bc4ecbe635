' Stand-in for the Z-Wave nodes behind the controller: each node has its protocol info (listening
' or not, basic/generic/specific device class), the command classes of its node information frame
' and a little state (level, thermostat mode and setpoints, temperature ...). Handle takes a
' command a node receives and gives the report it answers with (Nothing when it sends none).

Imports System.Collections.Generic

Public Class StandInNode

    Public ReadOnly NodeId As Byte
    Public ReadOnly Name As String
    Public Capability As Byte = &HD3       ' listening, routing
    Public Security As Byte = &H16
    Public BasicClass As Byte = &H4        ' routing slave
    Public GenericClass As Byte
    Public SpecificClass As Byte
    Public ReadOnly CommandClasses As New List(Of Byte)

    ' Manufacturer specific report: maker, product type, product id.
    Public Manufacturer As Integer = &H7FF0
    Public ProductType As Integer = 1
    Public ProductId As Integer = 1

    ' State
    Public Level As Byte = 0
    Public LastOnLevel As Byte = 99
    Public ThermostatMode As Byte = 1      ' heat
    Public OperatingState As Byte = 0      ' idle
    Public FanMode As Byte = 0             ' auto low
    Public FanState As Byte = 0            ' idle
    Public ReadOnly Setpoints As New Dictionary(Of Byte, Integer)   ' type -> tenths of a degree
    Public SetpointScale As Byte = 1       ' 0 Celsius, 1 Fahrenheit
    Public Temperature As Integer = 700    ' tenths of a degree, in SetpointScale
    Public Battery As Byte = 100
    Public ReadOnly Associations As New Dictionary(Of Byte, List(Of Byte))
    Public ReadOnly Configuration As New Dictionary(Of Byte, Integer)

    Public Sub New(ByVal nodeId As Byte, ByVal name As String, ByVal generic As Byte, ByVal specific As Byte, ByVal ParamArray classes As Byte())
        Me.NodeId = nodeId
        Me.Name = name
        GenericClass = generic
        SpecificClass = specific
        CommandClasses.AddRange(classes)
        Setpoints(1) = 680
        Setpoints(2) = 760
    End Sub

    Public ReadOnly Property IsListening As Boolean
        Get
            Return (Capability And &H80) <> 0
        End Get
    End Property

    Public Function Supports(ByVal cc As Byte) As Boolean
        Return cc = &H20 OrElse CommandClasses.Contains(cc)
    End Function

    ''' <summary>
    ''' The command class the node's value is reported under: the first switch, sensor or
    ''' thermostat class it has, else BASIC.
    ''' </summary>
    Public ReadOnly Property MainClass As Byte
        Get
            For Each cc As Byte In New Byte() {&H25, &H26, &H31, &H40}
                If CommandClasses.Contains(cc) Then Return cc
            Next
            Return &H20
        End Get
    End Property

    ''' <summary>
    ''' The report of the node's current value under its main class.
    ''' </summary>
    Public Function ValueReport() As Byte()
        Select Case MainClass
            Case &H25 : Return New Byte() {&H25, &H3, Level}
            Case &H26 : Return New Byte() {&H26, &H3, Level}
            Case &H31 : Return SensorReport()
            Case &H40 : Return New Byte() {&H40, &H3, ThermostatMode}
            Case Else : Return New Byte() {&H20, &H3, Level}
        End Select
    End Function

    Private Function SensorReport() As Byte()
        ' Air temperature, precision 1, scale, size 2.
        Dim pss As Byte = CByte((1 << 5) Or (SetpointScale << 3) Or 2)
        Return New Byte() {&H31, &H5, &H1, pss, CByte((Temperature >> 8) And &HFF), CByte(Temperature And &HFF)}
    End Function

    Private Function SetpointReport(ByVal spType As Byte) As Byte()
        Dim v As Integer = 0
        If Not Setpoints.TryGetValue(spType, v) Then v = 0
        Dim pss As Byte = CByte((1 << 5) Or (SetpointScale << 3) Or 2)
        Return New Byte() {&H43, &H3, spType, pss, CByte((v >> 8) And &HFF), CByte(v And &HFF)}
    End Function

    ''' <summary>
    ''' Sets the node's level as a switch does: 0 off, 1-99 that level (a binary switch turns on),
    ''' 255 back to the last on level.
    ''' </summary>
    Public Sub SetLevel(ByVal v As Byte)
        If v = 255 Then v = LastOnLevel
        If CommandClasses.Contains(&H25) AndAlso Not CommandClasses.Contains(&H26) Then
            If v > 0 Then v = 255
        ElseIf v > 99 Then
            v = 99
        End If
        Level = v
        If v > 0 AndAlso v <> 255 Then LastOnLevel = v
    End Sub

    ''' <summary>
    ''' Reads a value of size 1, 2 or 4 bytes, most significant first.
    ''' </summary>
    Private Shared Function ReadValue(ByVal p As Byte(), ByVal start As Integer, ByVal size As Integer) As Integer
        Dim v As Integer = 0
        For i As Integer = 0 To size - 1
            If start + i >= p.Length Then Exit For
            v = (v << 8) Or p(start + i)
        Next
        If size = 1 AndAlso v > 127 Then v -= 256
        If size = 2 AndAlso v > 32767 Then v -= 65536
        Return v
    End Function

    ''' <summary>
    ''' The node's answer to a command (class, command, parameters); Nothing for a command that is
    ''' not answered (a SET, an unknown class).
    ''' </summary>
    Public Function Handle(ByVal p As Byte()) As Byte()
        If p Is Nothing OrElse p.Length < 1 Then Return Nothing
        Dim cc As Byte = p(0)
        If cc = 0 Then Return Nothing                        ' NO_OPERATION
        If p.Length < 2 OrElse Not Supports(cc) Then Return Nothing
        Dim cmd As Byte = p(1)
        Select Case cc
            Case &H20, &H25, &H26                            ' BASIC, SWITCH_BINARY, SWITCH_MULTILEVEL
                If cmd = &H1 AndAlso p.Length > 2 Then SetLevel(p(2)) : Return Nothing
                If cmd = &H2 Then Return New Byte() {cc, &H3, Level}
                If cc = &H26 AndAlso cmd = &H4 Then Return Nothing   ' start level change
            Case &H27                                        ' SWITCH_ALL
                If cmd = &H2 Then Return New Byte() {&H27, &H3, &HFF}
                If cmd = &H4 Then SetLevel(255)
                If cmd = &H5 Then SetLevel(0)
            Case &H31                                        ' SENSOR_MULTILEVEL
                If cmd = &H4 Then Return SensorReport()
                If cmd = &H1 Then Return New Byte() {&H31, &H2, &H1}
                If cmd = &H3 Then Return New Byte() {&H31, &H6, &H1, CByte(1 << SetpointScale)}
            Case &H40                                        ' THERMOSTAT_MODE
                If cmd = &H1 AndAlso p.Length > 2 Then ThermostatMode = CByte(p(2) And &H1F) : Return Nothing
                If cmd = &H2 Then Return New Byte() {&H40, &H3, ThermostatMode}
                If cmd = &H4 Then Return New Byte() {&H40, &H5, &HF}          ' off, heat, cool, auto
            Case &H42                                        ' THERMOSTAT_OPERATING_STATE
                If cmd = &H2 Then Return New Byte() {&H42, &H3, OperatingState}
            Case &H43                                        ' THERMOSTAT_SETPOINT
                If cmd = &H1 AndAlso p.Length > 4 Then
                    Dim spType As Byte = CByte(p(2) And &HF)
                    Dim size As Integer = p(3) And &H7
                    Dim prec As Integer = (p(3) >> 5) And &H7
                    Dim v As Integer = ReadValue(p, 4, size)
                    ' Kept in tenths of a degree.
                    While prec < 1 : v *= 10 : prec += 1 : End While
                    While prec > 1 : v \= 10 : prec -= 1 : End While
                    SetpointScale = CByte((p(3) >> 3) And &H3)
                    Setpoints(spType) = v
                    Return Nothing
                End If
                If cmd = &H2 AndAlso p.Length > 2 Then Return SetpointReport(CByte(p(2) And &HF))
                If cmd = &H4 Then Return New Byte() {&H43, &H5, &H6}          ' heating 1, cooling 2
            Case &H44                                        ' THERMOSTAT_FAN_MODE
                If cmd = &H1 AndAlso p.Length > 2 Then FanMode = CByte(p(2) And &HF) : Return Nothing
                If cmd = &H2 Then Return New Byte() {&H44, &H3, FanMode}
                If cmd = &H4 Then Return New Byte() {&H44, &H5, &H3}          ' auto low, on low
            Case &H45                                        ' THERMOSTAT_FAN_STATE
                If cmd = &H2 Then Return New Byte() {&H45, &H3, FanState}
            Case &H70                                        ' CONFIGURATION
                If cmd = &H4 AndAlso p.Length > 3 Then
                    Configuration(p(2)) = ReadValue(p, 4, p(3) And &H7)
                    Return Nothing
                End If
                If cmd = &H5 AndAlso p.Length > 2 Then
                    Dim v As Integer = 0
                    Configuration.TryGetValue(p(2), v)
                    Return New Byte() {&H70, &H6, p(2), 1, CByte(v And &HFF)}
                End If
            Case &H72                                        ' MANUFACTURER_SPECIFIC
                If cmd = &H4 Then
                    Return New Byte() {&H72, &H5, CByte(Manufacturer >> 8), CByte(Manufacturer And &HFF), CByte(ProductType >> 8), CByte(ProductType And &HFF), CByte(ProductId >> 8), CByte(ProductId And &HFF)}
                End If
            Case &H80                                        ' BATTERY
                If cmd = &H2 Then Return New Byte() {&H80, &H3, Battery}
            Case &H85                                        ' ASSOCIATION
                Select Case cmd
                    Case &H1
                        If p.Length > 2 Then
                            If Not Associations.ContainsKey(p(2)) Then Associations(p(2)) = New List(Of Byte)
                            For i As Integer = 3 To p.Length - 1
                                If Not Associations(p(2)).Contains(p(i)) Then Associations(p(2)).Add(p(i))
                            Next
                        End If
                        Return Nothing
                    Case &H2
                        If p.Length > 2 Then
                            Dim r As New List(Of Byte)(New Byte() {&H85, &H3, p(2), 5, 0})
                            If Associations.ContainsKey(p(2)) Then r.AddRange(Associations(p(2)))
                            Return r.ToArray
                        End If
                    Case &H4
                        If p.Length > 2 AndAlso Associations.ContainsKey(p(2)) Then
                            If p.Length = 3 Then
                                Associations(p(2)).Clear()
                            Else
                                For i As Integer = 3 To p.Length - 1
                                    Associations(p(2)).Remove(p(i))
                                Next
                            End If
                        End If
                        Return Nothing
                    Case &H5
                        Return New Byte() {&H85, &H6, 1}
                End Select
            Case &H86                                        ' VERSION
                If cmd = &H11 Then Return New Byte() {&H86, &H12, 3, 4, 5, 1, 0}
                If cmd = &H13 AndAlso p.Length > 2 Then Return New Byte() {&H86, &H14, p(2), CByte(If(Supports(p(2)), 1, 0))}
        End Select
        Return Nothing
    End Function

End Class

Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The default value/status and value/graphic pairs of a device the user creates (and of the
''' switches and dimmers the Z-Wave node sync creates), and the adding of a pair to a device's
''' pairs that keeps ranges from overlapping.
''' </summary>
Friend Module Device_Code

    ''' <summary>
    ''' A new device: Off (0) and On (100) as status and control buttons, with their graphics; a
    ''' dimmable one also Dim (1 to 99) as a slider.
    ''' </summary>
    Public Sub Default_VSVG_Pairs(ByRef dv As DeviceClass, Optional ByVal dimmable As Boolean = False)
        If dv Is Nothing Then Exit Sub
        If dimmable Then
            Dim dimp As New VSVGPairs.VSPair(ePairStatusControl.Both)
            dimp.PairType = VSVGPairs.VSVGPairType.Range
            dimp.RangeStart = 1
            dimp.RangeEnd = 99
            dimp.RangeStatusPrefix = "Dim "
            dimp.RangeStatusSuffix = "%"
            dimp.Render = Enums.CAPIControlType.ValuesRangeSlider
            dimp.ControlUse = ePairControlUse._Dim
            Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, dimp)
        End If
        Dim off As New VSVGPairs.VSPair(ePairStatusControl.Both)
        off.PairType = VSVGPairs.VSVGPairType.SingleValue
        off.Value = 0
        off.Status = "Off"
        off.Render = Enums.CAPIControlType.Button
        off.ControlUse = ePairControlUse._Off
        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, off)

        Dim onp As New VSVGPairs.VSPair(ePairStatusControl.Both)
        onp.PairType = VSVGPairs.VSVGPairType.SingleValue
        onp.Value = 100
        onp.Status = "On"
        onp.Render = Enums.CAPIControlType.Button
        onp.ControlUse = ePairControlUse._On
        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, onp)

        Dim goff As New VSVGPairs.VGPair
        goff.PairType = VSVGPairs.VSVGPairType.SingleValue
        goff.Set_Value = 0
        goff.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, goff)

        Dim gon As New VSVGPairs.VGPair
        gon.PairType = VSVGPairs.VSVGPairType.SingleValue
        gon.Set_Value = 100
        gon.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, gon)
    End Sub

    Private Function Overlaps(ByVal aRange As Boolean, ByVal aStart As Double, ByVal aEnd As Double, ByVal bRange As Boolean, ByVal bStart As Double, ByVal bEnd As Double) As Boolean
        If Not aRange Then aEnd = aStart
        If Not bRange Then bEnd = bStart
        Return aStart <= bEnd AndAlso bStart <= aEnd
    End Function

    Private Function SameSide(ByVal a As ePairStatusControl, ByVal b As ePairStatusControl) As Boolean
        If a = ePairStatusControl.Both OrElse b = ePairStatusControl.Both Then Return True
        Return a = b
    End Function

    ''' <summary>
    ''' Adds the status pair, or replaces the pair of the same value and kind. A range that would
    ''' overlap another pair of the same kind (status/control) is not added: False.
    ''' </summary>
    Public Function Default_VS_Pairs_AddUpdateUtil(ByVal pairs As clsVSPairs, ByVal p As VSVGPairs.VSPair) As Boolean
        If pairs Is Nothing OrElse p Is Nothing Then Return False
        If p.PairType = VSVGPairs.VSVGPairType.Range AndAlso p.RangeEnd < p.RangeStart Then Return False
        Dim all() As VSVGPairs.VSPair = pairs.GetAllPairs
        If all IsNot Nothing Then
            For Each o As VSVGPairs.VSPair In all
                If o Is Nothing OrElse o Is p Then Continue For
                If Not SameSide(o.ControlStatus, p.ControlStatus) Then Continue For
                Dim isRangeO As Boolean = o.PairType = VSVGPairs.VSVGPairType.Range
                Dim isRangeP As Boolean = p.PairType = VSVGPairs.VSVGPairType.Range
                ' the same single value is replaced
                If Not isRangeO AndAlso Not isRangeP AndAlso o.Value = p.Value AndAlso o.ControlStatus = p.ControlStatus Then Continue For
                If Overlaps(isRangeO, o.RangeStart, o.RangeEnd, isRangeP, p.RangeStart, p.RangeEnd) AndAlso (isRangeO OrElse isRangeP) Then
                    If Not isRangeO Then
                        If Overlaps(False, o.Value, o.Value, isRangeP, p.RangeStart, p.RangeEnd) Then Return False
                    ElseIf Not isRangeP Then
                        If Overlaps(True, o.RangeStart, o.RangeEnd, False, p.Value, p.Value) Then Return False
                    Else
                        Return False
                    End If
                End If
            Next
        End If
        Return pairs.SetValue(p)
    End Function

    ''' <summary>
    ''' Adds the graphic pair, or replaces the pair of the same value. A pair that would overlap a
    ''' range (or a range that would cover another pair) is not added: False.
    ''' </summary>
    Public Function Default_VG_Pairs_AddUpdateUtil(ByVal pairs As clsVGPairs, ByVal p As VSVGPairs.VGPair) As Boolean
        If pairs Is Nothing OrElse p Is Nothing Then Return False
        Dim isRangeP As Boolean = p.PairType = VSVGPairs.VSVGPairType.Range
        If isRangeP AndAlso p.RangeEnd < p.RangeStart Then Return False
        Dim all() As VSVGPairs.VGPair = pairs.GetAllPairs
        If all IsNot Nothing Then
            For Each o As VSVGPairs.VGPair In all
                If o Is Nothing OrElse o Is p Then Continue For
                Dim isRangeO As Boolean = o.PairType = VSVGPairs.VSVGPairType.Range
                If Not isRangeO AndAlso Not isRangeP Then Continue For
                Dim oS As Double = If(isRangeO, o.RangeStart, o.Value)
                Dim oE As Double = If(isRangeO, o.RangeEnd, o.Value)
                Dim pS As Double = If(isRangeP, p.RangeStart, p.Value)
                Dim pE As Double = If(isRangeP, p.RangeEnd, p.Value)
                If oS <= pE AndAlso pS <= oE Then Return False
            Next
        End If
        Return pairs.SetValue(p)
    End Function

End Module

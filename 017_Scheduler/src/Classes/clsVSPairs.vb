Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs

Namespace Classes

    ''' <summary>
    ''' A device's value/status pairs (DeviceClass.VSPairs): which text a value shows and which
    ''' values can be sent as controls. Each pair (HomeSeerAPI.VSVGPairs.VSPair) is a single value or
    ''' a range and is a status pair, a control pair or both. The pairs are kept in value order, so
    ''' GetAllPairs(index) is stable between calls. Stored in the device records as a binary blob,
    ''' hence Serializable.
    ''' </summary>
    <Serializable()>
    Public Class clsVSPairs

        Private mvarPairs As New List(Of VSPair)

        ''' <summary>
        ''' Set when the pairs belong to a plug-in and are not to be edited in the web pages.
        ''' </summary>
        Public PairsProtected As Boolean

        Private Function Pairs() As List(Of VSPair)
            If mvarPairs Is Nothing Then mvarPairs = New List(Of VSPair)
            Return mvarPairs
        End Function

        Private Shared Function IsStatus(ByVal p As VSPair) As Boolean
            Return p.ControlStatus = ePairStatusControl.Status OrElse p.ControlStatus = ePairStatusControl.Both
        End Function

        Private Shared Function IsControl(ByVal p As VSPair) As Boolean
            Return p.ControlStatus = ePairStatusControl.Control OrElse p.ControlStatus = ePairStatusControl.Both
        End Function

        Private Shared Function Fits(ByVal p As VSPair, ByVal which As ePairStatusControl) As Boolean
            Select Case which
                Case ePairStatusControl.Status : Return IsStatus(p)
                Case ePairStatusControl.Control : Return IsControl(p)
                Case Else : Return True
            End Select
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock Me
                    Return Pairs.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property CountStatus() As Integer
            Get
                SyncLock Me
                    Return Pairs.FindAll(AddressOf IsStatus).Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The number of pairs that are status pairs only (not also control pairs).
        ''' </summary>
        Public ReadOnly Property CountStatusOnly() As Integer
            Get
                SyncLock Me
                    Return Pairs.FindAll(Function(p) p IsNot Nothing AndAlso p.ControlStatus = ePairStatusControl.Status).Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property CountControl() As Integer
            Get
                SyncLock Me
                    Return Pairs.FindAll(AddressOf IsControl).Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Every pair, in value order. The array is a copy; the pairs in it are the stored ones.
        ''' </summary>
        Public Function GetAllPairs() As VSPair()
            SyncLock Me
                Return Pairs.ToArray
            End SyncLock
        End Function

        Public Function GetStatusPairs() As VSPair()
            SyncLock Me
                Return Pairs.FindAll(AddressOf IsStatus).ToArray
            End SyncLock
        End Function

        Public Function GetControlPairs() As VSPair()
            SyncLock Me
                Return Pairs.FindAll(AddressOf IsControl).ToArray
            End SyncLock
        End Function

        ''' <summary>
        ''' The first pair covering Value that serves as Which (a Both pair serves as either; asking
        ''' for Both takes any pair). Nothing when there is none.
        ''' </summary>
        Public Function GetPairByValue(ByVal Value As Double, ByVal Which As ePairStatusControl) As VSPair
            SyncLock Me
                For Each p As VSPair In Pairs()
                    If p Is Nothing Then Continue For
                    If p.Covers(Value) AndAlso Fits(p, Which) Then Return p
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function ContainsValue(ByVal Value As Double) As Boolean
            Return GetPairByValue(Value, ePairStatusControl.Both) IsNot Nothing
        End Function

        ''' <summary>
        ''' Adds the pair, replacing a stored pair of the same value and the same status/control
        ''' kind. False for Nothing.
        ''' </summary>
        Public Function SetValue(ByVal Pair As VSPair) As Boolean
            If Pair Is Nothing Then Return False
            SyncLock Me
                Pairs.RemoveAll(Function(p) p Is Nothing OrElse (p.Value = Pair.Value AndAlso p.ControlStatus = Pair.ControlStatus))
                Pairs.Add(Pair)
                Pairs.Sort(Function(a, b) a.Value.CompareTo(b.Value))
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Gives the stored pair another status/control kind; False when the pair is not stored.
        ''' </summary>
        Public Function ChangePairStatusControl(ByVal Pair As VSPair, ByVal NewStatusControl As ePairStatusControl) As Boolean
            If Pair Is Nothing Then Return False
            SyncLock Me
                If Not Pairs.Contains(Pair) Then Return False
                Pair.ControlStatus = NewStatusControl
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Removes every pair whose value is Value; True when one was removed.
        ''' </summary>
        Public Function ClearValue(ByVal Value As Double) As Boolean
            SyncLock Me
                Return Pairs.RemoveAll(Function(p) p Is Nothing OrElse p.Value = Value) > 0
            End SyncLock
        End Function

        Public Function ClearStatusOnlyValue(ByVal Value As Double) As Boolean
            Return ClearKind(Value, ePairStatusControl.Status)
        End Function

        Public Function ClearControlOnlyValue(ByVal Value As Double) As Boolean
            Return ClearKind(Value, ePairStatusControl.Control)
        End Function

        Public Function ClearBothOnlyValue(ByVal Value As Double) As Boolean
            Return ClearKind(Value, ePairStatusControl.Both)
        End Function

        Private Function ClearKind(ByVal Value As Double, ByVal Kind As ePairStatusControl) As Boolean
            SyncLock Me
                Return Pairs.RemoveAll(Function(p) p IsNot Nothing AndAlso p.Value = Value AndAlso p.ControlStatus = Kind) > 0
            End SyncLock
        End Function

        Public Sub ClearAll()
            SyncLock Me
                Pairs.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The status text for Value (from the first status pair covering it), "" when none does.
        ''' </summary>
        Public Function GetString(ByVal Value As Double, ByVal ScaleText As String, ByVal AdditionalData() As String) As String
            Dim p As VSPair = GetPairByValue(Value, ePairStatusControl.Status)
            If p Is Nothing Then Return ""
            Return p.GetPairString(Value, ScaleText, AdditionalData)
        End Function

        ''' <summary>
        ''' The control label for Value (from the first control pair covering it), "" when none does.
        ''' </summary>
        Public Function GetStringControl(ByVal Value As Double, ByVal ScaleText As String, ByVal AdditionalData() As String) As String
            Dim p As VSPair = GetPairByValue(Value, ePairStatusControl.Control)
            If p Is Nothing Then Return ""
            Return p.GetPairString(Value, ScaleText, AdditionalData)
        End Function

        ''' <summary>
        ''' Looks for a status pair whose text is Text (case is ignored). A single-value pair gives its
        ''' value; a range pair matches when the text, without its prefix and suffix, is a number that
        ''' maps into the range. On a match ResultVal holds the value and the result is True.
        ''' </summary>
        Public Function MatchString(ByVal Text As String, ByRef ResultVal As Double, ByVal ScaleText As String, ByVal AdditionalData() As String) As Boolean
            If Text Is Nothing Then Return False
            Dim t As String = Text.Trim
            For Each p As VSPair In GetStatusPairs()
                If p Is Nothing Then Continue For
                If p.PairType = VSVGPairType.Range Then
                    Dim s As String = t
                    If Not String.IsNullOrEmpty(p.RangeStatusPrefix) AndAlso s.StartsWith(p.RangeStatusPrefix, StringComparison.OrdinalIgnoreCase) Then s = s.Substring(p.RangeStatusPrefix.Length)
                    If Not String.IsNullOrEmpty(p.RangeStatusSuffix) AndAlso s.EndsWith(p.RangeStatusSuffix, StringComparison.OrdinalIgnoreCase) Then s = s.Substring(0, s.Length - p.RangeStatusSuffix.Length)
                    If p.HasScale AndAlso Not String.IsNullOrEmpty(ScaleText) AndAlso s.EndsWith(ScaleText, StringComparison.OrdinalIgnoreCase) Then s = s.Substring(0, s.Length - ScaleText.Length)
                    Dim d As Double
                    If Double.TryParse(s.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                        Dim v As Double = d - p.ValueOffset
                        If p.Covers(v) Then
                            ResultVal = v
                            Return True
                        End If
                    End If
                Else
                    If String.Equals(p.GetPairString(p.Value, ScaleText, AdditionalData).Trim, t, StringComparison.OrdinalIgnoreCase) _
                        OrElse String.Equals(If(p.Status, "").Trim, t, StringComparison.OrdinalIgnoreCase) Then
                        ResultVal = p.Value
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

    End Class

    ''' <summary>
    ''' A device's value/graphic pairs (DeviceClass.VGPairs): which image a value shows. Each pair
    ''' (HomeSeerAPI.VSVGPairs.VGPair) is a single value or a range; kept in value order. Stored in
    ''' the device records as a binary blob, hence Serializable.
    ''' </summary>
    <Serializable()>
    Public Class clsVGPairs

        Private mvarPairs As New List(Of VGPair)

        ''' <summary>
        ''' Set when the pairs belong to a plug-in and are not to be edited in the web pages.
        ''' </summary>
        Public PairsProtected As Boolean

        Private Function Pairs() As List(Of VGPair)
            If mvarPairs Is Nothing Then mvarPairs = New List(Of VGPair)
            Return mvarPairs
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                SyncLock Me
                    Return Pairs.Count
                End SyncLock
            End Get
        End Property

        Public Function GetAllPairs() As VGPair()
            SyncLock Me
                Return Pairs.ToArray
            End SyncLock
        End Function

        ''' <summary>
        ''' The first pair covering Value, Nothing when there is none.
        ''' </summary>
        Public Function GetPairByValue(ByVal Value As Double) As VGPair
            SyncLock Me
                For Each p As VGPair In Pairs()
                    If p IsNot Nothing AndAlso p.Covers(Value) Then Return p
                Next
            End SyncLock
            Return Nothing
        End Function

        Public Function ContainsValue(ByVal Value As Double) As Boolean
            Return GetPairByValue(Value) IsNot Nothing
        End Function

        ''' <summary>
        ''' The image for Value, "" when no pair covers it.
        ''' </summary>
        Public Function GetGraphic(ByVal Value As Double) As String
            Dim p As VGPair = GetPairByValue(Value)
            If p Is Nothing Then Return ""
            Return p.GetGraphic(Value)
        End Function

        ''' <summary>
        ''' Adds the pair, replacing a stored pair of the same value. False for Nothing.
        ''' </summary>
        Public Function SetValue(ByVal Pair As VGPair) As Boolean
            If Pair Is Nothing Then Return False
            SyncLock Me
                Pairs.RemoveAll(Function(p) p Is Nothing OrElse p.Value = Pair.Value)
                Pairs.Add(Pair)
                Pairs.Sort(Function(a, b) a.Value.CompareTo(b.Value))
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Removes the pair whose value is Value; True when one was removed.
        ''' </summary>
        Public Function ClearValue(ByVal Value As Double) As Boolean
            SyncLock Me
                Return Pairs.RemoveAll(Function(p) p Is Nothing OrElse p.Value = Value) > 0
            End SyncLock
        End Function

        Public Sub ClearAll()
            SyncLock Me
                Pairs.Clear()
            End SyncLock
        End Sub

    End Class

End Namespace

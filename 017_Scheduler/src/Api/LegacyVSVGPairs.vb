Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' Value/status pairs (what a device value means and how it is controlled) and value/graphic
    ''' pairs (which image a device value shows). A class, so that files can import it
    ''' (Imports HomeSeerAPI.VSVGPairs).
    ''' </summary>
    Partial Public Class VSVGPairs

        ''' <summary>
        ''' A pair stands for one value or for a range of values.
        ''' </summary>
        <Serializable()>
        Public Enum VSVGPairType
            SingleValue = 1
            Range = 2
        End Enum

        ''' <summary>
        ''' The kind of value a pair holds.
        ''' </summary>
        <Serializable()>
        Public Enum ValuesType
            Number = 0
        End Enum

        ''' <summary>
        ''' Where a control is drawn in the device's control grid (1-based row and column).
        ''' </summary>
        <Serializable()>
        Public Class RenderLocation
            Public Row As Integer
            Public Column As Integer
            Public ColumnSpan As Integer
        End Class

        ''' <summary>
        ''' One value (or range) of a device with the status text it means. A status pair gives the
        ''' text shown for the value, a control pair offers the value as a control, a Both pair
        ''' does both.
        ''' </summary>
        <Serializable()>
        Public Class VSPair

            Private mvarValue As Double
            Private mvarControlStatus As ePairStatusControl

            Public PairType As VSVGPairType = VSVGPairType.SingleValue
            Public Status As String = ""
            Public RangeStart As Double
            Public RangeEnd As Double
            Public RangeStatusPrefix As String = ""
            Public RangeStatusSuffix As String = ""
            Public RangeStatusDecimals As Integer
            ''' <summary>
            ''' The step between the values offered for a range control; 0 or less means 1.
            ''' </summary>
            Public RangeStatusDivisor As Double
            ''' <summary>
            ''' Added to the value of a range pair when it is shown; taken off again when a shown
            ''' value is turned back into a control value (ReverseRangeStatusToControl).
            ''' </summary>
            Public ValueOffset As Double
            ''' <summary>
            ''' A range status shows the device's scale text (e.g. F or C) after the value.
            ''' </summary>
            Public HasScale As Boolean
            ''' <summary>
            ''' A single value status shows the value after its text.
            ''' </summary>
            Public IncludeValues As Boolean
            ''' <summary>
            ''' The status text takes the device's additional display data: @%0@, @%1@ ... in the
            ''' text stand for its entries.
            ''' </summary>
            Public HasAdditionalData As Boolean
            Public Render As Enums.CAPIControlType = Enums.CAPIControlType.Values
            Public Render_Location As New RenderLocation
            Public ControlUse As ePairControlUse = ePairControlUse.Not_Specified

            Public Sub New(ByVal ControlStatus As ePairStatusControl)
                mvarControlStatus = ControlStatus
            End Sub

            Public Property ControlStatus() As ePairStatusControl
                Get
                    Return mvarControlStatus
                End Get
                Set(value As ePairStatusControl)
                    mvarControlStatus = value
                End Set
            End Property

            ''' <summary>
            ''' The value of a single value pair; for a range pair its RangeStart.
            ''' </summary>
            Public Property Value() As Double
                Get
                    If PairType = VSVGPairType.Range Then Return RangeStart
                    Return mvarValue
                End Get
                Set(value As Double)
                    mvarValue = value
                End Set
            End Property

            ''' <summary>
            ''' The pair covers the value: equal to it, or within the range.
            ''' </summary>
            Public Function Covers(ByVal forValue As Double) As Boolean
                If PairType = VSVGPairType.Range Then
                    Return forValue >= RangeStart AndAlso forValue <= RangeEnd
                End If
                Return forValue = mvarValue
            End Function

            ''' <summary>
            ''' The status text for a value of this pair. A range pair shows prefix, the value plus
            ''' ValueOffset rounded to RangeStatusDecimals, then the scale (HasScale) and suffix.
            ''' </summary>
            Public Function GetPairString(ByVal forValue As Double, ByVal ScaleText As String, ByVal AdditionalData() As String) As String
                Dim s As String
                If PairType = VSVGPairType.Range Then
                    Dim dec As Integer = Math.Max(0, RangeStatusDecimals)
                    Dim shown As Double = Math.Round(forValue + ValueOffset, dec)
                    s = RangeStatusPrefix & shown.ToString("F" & dec.ToString)
                    If HasScale AndAlso Not String.IsNullOrEmpty(ScaleText) Then s &= ScaleText
                    s &= RangeStatusSuffix
                Else
                    s = Status
                    If IncludeValues Then s &= " " & forValue.ToString
                End If
                If HasAdditionalData AndAlso AdditionalData IsNot Nothing Then
                    For i As Integer = 0 To AdditionalData.Length - 1
                        s = s.Replace("@%" & i.ToString & "@", AdditionalData(i))
                    Next
                End If
                Return s
            End Function

            ''' <summary>
            ''' Turns a device value shown through this range pair back into the value of the
            ''' control: the ValueOffset is taken off and the result kept within the range.
            ''' </summary>
            Public Function ReverseRangeStatusToControl(ByVal statusValue As Double) As Double
                Dim v As Double = statusValue - ValueOffset
                If PairType = VSVGPairType.Range Then
                    If v < RangeStart Then v = RangeStart
                    If v > RangeEnd Then v = RangeEnd
                End If
                Return v
            End Function

        End Class

        ''' <summary>
        ''' One value (or range) of a device with the image shown for it.
        ''' </summary>
        <Serializable()>
        Public Class VGPair

            Private mvarValue As Double

            Public PairType As VSVGPairType = VSVGPairType.SingleValue
            Public Graphic As String = ""
            ''' <summary>
            ''' The range of a range pair with how its values are shown; Nothing until RangeStart or
            ''' RangeEnd is set.
            ''' </summary>
            Public Range As CAPI.CAPIControl.clsValueRange

            Public Property RangeStart() As Double
                Get
                    If Range Is Nothing Then Return 0
                    Return Range.RangeStart
                End Get
                Set(value As Double)
                    If Range Is Nothing Then Range = New CAPI.CAPIControl.clsValueRange
                    Range.RangeStart = value
                End Set
            End Property

            Public Property RangeEnd() As Double
                Get
                    If Range Is Nothing Then Return 0
                    Return Range.RangeEnd
                End Get
                Set(value As Double)
                    If Range Is Nothing Then Range = New CAPI.CAPIControl.clsValueRange
                    Range.RangeEnd = value
                End Set
            End Property

            ''' <summary>
            ''' The value of a single value pair (set through Set_Value); for a range pair its
            ''' RangeStart.
            ''' </summary>
            Public ReadOnly Property Value() As Double
                Get
                    If PairType = VSVGPairType.Range Then Return RangeStart
                    Return mvarValue
                End Get
            End Property

            Public WriteOnly Property Set_Value() As Double
                Set(value As Double)
                    mvarValue = value
                End Set
            End Property

            Public Function Covers(ByVal forValue As Double) As Boolean
                If PairType = VSVGPairType.Range Then
                    Return forValue >= RangeStart AndAlso forValue <= RangeEnd
                End If
                Return forValue = mvarValue
            End Function

            ''' <summary>
            ''' The image for a value of this pair ("" when the pair does not cover it).
            ''' </summary>
            Public Function GetGraphic(ByVal forValue As Double) As String
                If Covers(forValue) Then Return Graphic
                Return ""
            End Function

        End Class

    End Class

End Namespace

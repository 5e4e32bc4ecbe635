Imports System.Text

Namespace Classes

    ''' <summary>
    ''' Trigger or condition on a named counter's value (clsCOUNTER in EventManager). The counter is
    ''' kept by name only (mvarCounterName) and looked up each time it is used. As a trigger it is
    ''' tested when a counter action changes the counter (a TYPE_COUNTER record from EvACT_COUNTER or
    ''' the API), while the change is still staged in the counter's New_Value; as a condition it
    ''' tests the counter's current value.
    ''' Sub-types: 1 the value becomes, 2 the value is less than, 3 the value is more than.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_COUNTER
        Inherits EvTrig_Common

        ''' <summary>
        ''' The counter's name; the only link to the counter, set by the pages and the import.
        ''' </summary>
        Public mvarCounterName As String = ""
        Private mvarValueTrigger As Double

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_COUNTER
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "A Counter's Value is..."
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 3
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Dim i As Integer = If(iSubTrig < 0, TriggerSubType, iSubTrig)
                Select Case i
                    Case 1 : Return "A Counter's Value Becomes..."
                    Case 2 : Return "A Counter's Value is Less than..."
                    Case 3 : Return "A Counter's Value is More than..."
                End Select
                Return ""
            End Get
        End Property

        Public ReadOnly Property CounterName As String
            Get
                If mvarCounterName Is Nothing Then Return ""
                Return mvarCounterName
            End Get
        End Property

        ''' <summary>
        ''' The value the counter is compared with.
        ''' </summary>
        Public Property Value_Trigger As Double
            Get
                Return mvarValueTrigger
            End Get
            Set(ByVal Value As Double)
                mvarValueTrigger = Value
            End Set
        End Property

        ''' <summary>
        ''' The counter named by mvarCounterName, Nothing when there is none.
        ''' </summary>
        Private Function Counter() As clsCOUNTER
            If CounterName.Trim = "" OrElse EventManager Is Nothing Then Return Nothing
            Try
                Return EventManager.CounterGet(CounterName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Protected Overrides Function IsConfigured() As Boolean
            If TriggerSubType < 1 OrElse TriggerSubType > 3 Then Return False
            Return Counter() IsNot Nothing
        End Function

        ''' <summary>
        ''' As a trigger: True only while a change of the counter is staged (New_Value_Set), for the
        ''' staged value. "Becomes" needs that value to equal Value_Trigger. As a condition the current
        ''' value is compared (the staged one when a change is pending).
        ''' </summary>
        Public Function TriggerTrue() As Boolean
            Dim c As clsCOUNTER = Counter()
            If c Is Nothing Then Return False
            If Not CatchUpAllows() Then Return False
            Dim v As Double
            If c.New_Value_Set Then
                v = c.New_Value
            Else
                If Not Condition Then Return False
                v = c.Value
            End If
            Select Case TriggerSubType
                Case 1 : Return v = mvarValueTrigger
                Case 2 : Return v < mvarValueTrigger
                Case 3 : Return v > mvarValueTrigger
            End Select
            Return False
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                If TriggerSubType < 1 OrElse TriggerSubType > 3 Then Return ""
                Dim names As New SortedList(StringComparer.OrdinalIgnoreCase)
                For Each c As clsCOUNTER In EventManager.GetCounters
                    If c Is Nothing OrElse c.CounterName Is Nothing Then Continue For
                    If Not names.ContainsKey(c.CounterName.Trim) Then names.Add(c.CounterName.Trim, c.CounterName.Trim)
                Next
                sb.Append("Counter:")
                Dim dl As New clsJQuery.jqDropList("CounterName" & sUnique, "Events", True)
                If Not names.ContainsKey(CounterName.Trim) Then dl.AddItem("(Select A Counter)", "", True)
                For i As Integer = 0 To names.Count - 1
                    Dim n As String = CStr(names.GetByIndex(i))
                    dl.AddItem(n, n, String.Equals(n, CounterName.Trim, StringComparison.OrdinalIgnoreCase))
                Next
                sb.Append(dl.Build)
                Dim tb As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", mvarValueTrigger.ToString, "Events", 8, True)
                sb.Append(" Value: " & tb.Build)
            Catch ex As Exception
                sb.Append("Error building Counter UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Dim sb As New StringBuilder
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, TriggerID)
                Dim s As String = Nothing
                If f.TryGetValue("CounterName", s) AndAlso s <> "" Then
                    If EventManager.CounterExists(s) Then
                        mvarCounterName = EventManager.CounterGet(s).CounterName
                    Else
                        sb.Append("The counter " & s & " does not exist.")
                    End If
                End If
                If f.TryGetValue("CounterValue", s) AndAlso s <> "" Then
                    Dim d As Double
                    If Double.TryParse(s, d) Then
                        mvarValueTrigger = d
                    Else
                        sb.Append("Counter value of " & s & " is not a number.")
                    End If
                End If
            Catch ex As Exception
                sb.Append("Error processing counter UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function FormatUI() As String
            Dim sName As String = If(CounterName.Trim = "", "A counter", "Counter " & CounterName)
            Select Case TriggerSubType
                Case 1 : Return sName & "'s value becomes " & mvarValueTrigger.ToString
                Case 2 : Return sName & "'s value is less than " & mvarValueTrigger.ToString
                Case 3 : Return sName & "'s value is more than " & mvarValueTrigger.ToString
            End Select
            Return ""
        End Function

    End Class

End Namespace

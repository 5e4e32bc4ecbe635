' A time-of-day event trigger that decides whether a given moment matches one of fifteen subtypes:
' an exact time, before or after a time, sunrise or sunset with an optional offset, daytime or
' nighttime, or windows bounded by sunrise or sunset and a set time. Every method reads the same
' shared state: the subtype number, the Condition flag, ev_time and ev_offset. Condition switches
' comparisons and displayed times between minute and second resolution, and the range subtypes 2,
' 3 and 10 to 15 work only when it is set. BuildUI renders editing controls, ProcessPostUI writes
' posted values back into ev_time and ev_offset, FormatUI renders a read-only summary, and
' TriggerTrue evaluates the rule. When the owning event carries the security flag and global
' security mode is on, security_offset minutes shift the configured, sunrise and sunset times.
Option Explicit On

Namespace Classes
''' <summary>
''' Fields marked OptionalField with VersionAdded 2 let serialized data that lacks them still
''' deserialize, and those fields are left at their defaults.
''' </summary>
<Serializable()>
Friend Class EvTrig_TIME
	Implements EvTrig_BASE
	
	''' <summary>
	''' Values 1 to 15 select the rule. Any other value gives an empty name, an unconfigured state,
	''' empty UI text and False from TriggerTrue.
	''' </summary>
	Private mvarTriggerSubType As Integer
	''' <summary>
	''' ProcessPostUI compares this with each decoded control's group ID, so only fields that belong
	''' to this trigger's group are accepted.
	''' </summary>
	Private mvarTriggerGroupID As Short

	
	Private mvarRef As Integer 'trigger is owned by the event with this ID
	
	
	''' <summary>
	''' When True, times are compared and shown to the minute with short time strings and seconds
	''' are hidden. When False, everything works to the second. Subtypes 2, 3 and 10 to 15 require
	''' True.
	''' </summary>
	Private mvarCondition As Boolean
	''' <summary>
	''' Bits are read by Misc and changed by Misc_Set and Misc_Clear. Reading TriggerConfigured
	''' rewrites the TRIGGER_CONFIGURED bit.
	''' </summary>
	Private mvarTrigMISC As UInt32 'a holder for misc bit flags

	''' <summary>
	''' These are minutes added in security mode. Any value below 1 is replaced through SetSecOffset
	''' whenever a security event is shown or evaluated.
	''' </summary>
	<System.Runtime.Serialization.OptionalField(VersionAdded:=2)> Public security_offset As Short
	''' <summary>
	''' Only the time of day is used. Nothing, the Date default, means unconfigured for subtypes 1,
	''' 2, 3 and 12 to 15.
	''' </summary>
	<System.Runtime.Serialization.OptionalField(VersionAdded:=2)> Public ev_time As Date = Nothing
	Private mvar_ev_time As Date
	''' <summary>
	''' Subtracted from sunrise or sunset for subtypes 5 and 8, and added for 6 and 9. A zero span
	''' leaves those subtypes unconfigured.
	''' </summary>
	<System.Runtime.Serialization.OptionalField(VersionAdded:=2)> Public ev_offset As TimeSpan
	Private mvarMessage As String = ""
	''' <summary>
	''' This lock is held for the whole of TriggerTrue. TriggerTrue recreates it if it is Nothing
	''' before locking.
	''' </summary>
	Private TriggerTrueTimeLock As Object = New Object
	<Newtonsoft.Json.JsonIgnore>
	Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
		Get
			' The getter never returns Nothing, and a Nothing assignment in the setter is stored
			' as an empty string.
			If mvarMessage Is Nothing Then mvarMessage = ""
			Return mvarMessage
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then mvarMessage = "" : Exit Property
			mvarMessage = Value
		End Set
	End Property
	
	''' <summary>
	''' This returns True for any trigger number; the argument is not read.
	''' </summary>
	Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
		Get
			Return True
		End Get
	End Property

	Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
		Get
			Return True
		End Get
	End Property
	
	Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
		Get
			TriggerSubType = mvarTriggerSubType
		End Get
		Set(ByVal Value As Integer)
			mvarTriggerSubType = Value
		End Set
	End Property
	
	Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
		Get
			' The count matches the subtype cases 1 to 15 handled by SubTriggerName and
			' TriggerTrue.
			SubTriggerCount = 15
		End Get
	End Property
	
	Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
		Get  ' Returns a Trigger string
			' Passing -1 makes the indexed overload fall back to the stored subtype.
			SubTriggerName = SubTriggerName(-1)
		End Get
	End Property

	Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
		Get  ' Returns a Trigger string

			Dim SubTriType As Integer
			' A negative index names the current subtype, and a non-negative one names that
			' subtype number.
			If (iSubTrig < 0) Then
				SubTriType = mvarTriggerSubType
			Else
				SubTriType = iSubTrig
			End If
			
			Select Case SubTriType
				Case 1
					Return "The Time is This:"
				Case 2
					' Range subtypes get a label only when Condition is True, and otherwise return
					' an empty string, just as unknown numbers do.
					If mvarCondition Then
						Return "The Time is Before This:"
					Else
						Return ""
					End If
				Case 3
					If mvarCondition Then
						Return "The Time is After This:"
					Else
						Return ""
					End If
				Case 4
					Return "The Time is Sunrise"
				Case 5
					Return "The Time is This Before Sunrise"
				Case 6
					Return "The Time is This After Sunrise"
				Case 7
					Return "The Time is Sunset"
				Case 8
					Return "The Time is This Before Sunset"
				Case 9
					Return "The Time is This After Sunset"
				Case 10
					If mvarCondition Then
						Return "The Time is Daytime (after sunrise, before sunset)."
					Else
						Return ""
					End If
				Case 11
					If mvarCondition Then
						Return "The Time is Nighttime (after sunset, before sunrise)."
					Else
						Return ""
					End If
				Case 12
					If mvarCondition Then
						Return "The Time is Before Sunrise, but after this:"
					Else
						Return ""
					End If
				Case 13
					If mvarCondition Then
						Return "The Time is Before Sunset, but After This:"
					Else
						Return ""
					End If
				Case 14
					If mvarCondition Then
						Return "The Time is After Sunrise, but Before This:"
					Else
						Return ""
					End If
				Case 15
					If mvarCondition Then
						Return "The Time is After Sunset, but Before This:"
					Else
						Return ""
					End If
				Case Else
					Return ""
			End Select
		End Get
	End Property
	
	''' <summary>
	''' This getter has a side effect: after deciding, it sets or clears TRIGGER_CONFIGURED in
	''' mvarTrigMISC. For example, subtype 2 with ev_time set but Condition False passes the first
	''' Select, is then forced to False, and the bit is cleared.
	''' </summary>
	Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
		Get
			Dim isConfigured As Boolean = False
			
			Select Case mvarTriggerSubType
				Case 4, 7 ' Sunrise or sunset
					isConfigured = True
				Case 5, 6, 8, 9
					' An offset subtype needs a non-zero offset. An offset of 00:00:00 is
					' therefore unconfigured, even though the rule would then equal plain sunrise
					' or sunset.
					If ev_offset.TotalSeconds <> 0 Then
						isConfigured = True
					Else
						isConfigured = False
					End If
				Case 1, 2, 3, 12, 13, 14, 15  ' TimeIs, Before, After,  12 = Before Sunrise, but After 13= before sunset, but after 14,15 = after sunrise/sunset, but before: this
					' Comparing a Date with Nothing tests against the default Date, so an ev_time
					' that was never set counts as missing.
					If ev_time = Nothing Then
						isConfigured = False
					Else
						isConfigured = True
					End If
				Case 10, 11
					isConfigured = True
				Case Else
					isConfigured = False
			End Select
			
			' Force False if condition is false for these subtypes
			Select Case mvarTriggerSubType
				' This second Select runs after the first and can only turn True into False, for
				' the subtypes that need Condition.
				Case 2, 3, 10, 11, 12, 13, 14, 15
					If Not mvarCondition Then
						isConfigured = False
					End If
			End Select

			If (isConfigured) Then
				Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
			Else
				Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
			End If
			
			TriggerConfigured = isConfigured
		End Get
	End Property
	
	Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
		Get  ' Returns a Trigger string
			TriggerName = "The Time Is..."
		End Get
	End Property
	''' <summary>
	''' With DefaultValue 0 and IgnoreAndPopulate, Json.NET omits the value when it is 0 and fills
	''' in 0 when it is absent on read.
	''' </summary>
	<System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
	Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
		Get
			Return mvarTriggerGroupID
		End Get
		Set(ByVal Value As Short)
			mvarTriggerGroupID = Value
		End Set
	End Property
	''' <summary>
	''' BuildUI, FormatUI and TriggerTrue use this ID with EventManager.GetEvent to reach the owning
	''' event and read its security flag.
	''' </summary>
	Public Property evRef() As Integer Implements EvTrig_BASE.evRef
		Get
			evRef = mvarRef
		End Get
		Set(ByVal Value As Integer)
			mvarRef = Value
		End Set
	End Property
	Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
		Get
			TriggerType = TRIGGER_TYPE.TYPE_TIME 'this is a TimeTrigger
		End Get
	End Property

	''' <summary>
	''' The misc bits are not written to JSON output.
	''' </summary>
	<Newtonsoft.Json.JsonIgnore>
	Public Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
		Get
			Return mvarTrigMISC
		End Get
		Set(ByVal Value As UInt32)
			mvarTrigMISC = Value
		End Set
	End Property

	Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
		' This returns True if any bit of CheckMisc is set, so a combined mask tests "at least
		' one", not "all".
		If (mvarTrigMISC And CheckMisc) <> 0 Then
			Misc = True
		Else
			Misc = False
		End If
	End Function

	Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
		mvarTrigMISC = mvarTrigMISC Or Misc
	End Sub

	Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
		' And Not clears only the given bits and leaves the others untouched.
		mvarTrigMISC = mvarTrigMISC And Not (Misc)
	End Sub
	
	
	''' <summary>
	''' Builds the HTML editor fragment. Control names are "evTime" or "Offset" plus sUnique, and
	''' ProcessPostUI later matches them by decoded Name_or_ID. A failed event lookup is treated as
	''' non-security, and any exception is swallowed, returning whatever text was built so far.
	''' </summary>
	Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
		Dim stb As New System.Text.StringBuilder
		Dim tp As clsJQuery.jqTimePicker
		Dim dt As Date = Nothing
		Dim security As Boolean = False
		Dim sSec As String = ""
		
		Dim objEvent As EventClass = Nothing
		Try
			objEvent = EventManager.GetEvent(evRef)
		Catch
			objEvent = Nothing
		End Try
		If (objEvent IsNot Nothing) Then
			If objEvent.MiscCheck(evMISC.SECURITY) Then security = True
		End If
		
		' Make sure we have a security offset set
		If (security) And (security_offset < 1) Then SetSecOffset(Me)
		
		' The "(Security)" suffix marks the event as a security event even when global security
		' mode is off.
		If security = True Then
			sSec = " " & HTML_Font("", "", "event_Txt_String") & "(Security)</font>"
		End If
		
		Try
			Select Case mvarTriggerSubType
				' Sunrise and sunset have nothing to edit, so the computed time is shown instead.
				' The security offset is included only when gSecurityMode is also on.
				Case 4, 7 'sunrise, sunset message
					stb.Append("which is at ")
					stb.Append(HTML_Font("", "", "event_Txt_Option") & vbCrLf)
					If mvarTriggerSubType = 4 Then
						dt = TriggerDateTimeSunrise(security And gSecurityMode)
					Else
						dt = TriggerDateTimeSunset(security And gSecurityMode)
					End If
					If mvarCondition Then
						stb.Append(dt.ToShortTimeString & sSec)
					Else
						stb.Append(dt.ToLongTimeString & sSec)
					End If
					stb.Append("</font>" & vbCrLf)
				Case 5, 6, 8, 9
					' Offset subtypes get a time-span picker that submits the form on change and
					' shows seconds only when Condition is False.
					Dim TSP As New clsJQuery.jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
					TSP.showSeconds = IIf(mvarCondition, False, True)
					TSP.showDays = False
					TSP.defaultTimeSpan = ev_offset
					TSP.width = 3
					TSP.submitForm = True
					stb.Append(TSP.Build() & sSec)
				Case 1, 2, 3, 12, 13, 14, 15
					' The time picker's default text uses short or long format to match the
					' comparison resolution chosen by Condition.
					tp = New clsJQuery.jqTimePicker("evTime" & sUnique, "Time:", "Events", True)
					tp.ampm = True
					tp.showSeconds = IIf(mvarCondition, False, True)
					If mvarCondition Then
						tp.defaultValue = ev_time.ToShortTimeString
					Else
						tp.defaultValue = ev_time.ToLongTimeString
					End If
					tp.editable = False
					tp.width = 5
					stb.Append(tp.Build() & sSec)
				' Daytime and nighttime have no value to set, so the fragment is empty.
				Case 10, 11 'daytime , nighttime
					Return ""
				Case Else
					Return ""
			End Select
		Catch ex As Exception
		End Try
		Return stb.ToString
	End Function
	
	''' <summary>
	''' Takes gSunriseDt and shifts it by ev_offset according to the subtype, then adds
	''' security_offset minutes if Security is set. Example: sunrise 06:30, subtype 5, offset 00:20
	''' gives 06:10; with Security and an offset of 7 it gives 06:17. Subtypes 4, 7 and all others
	''' take no offset.
	''' </summary>
	Private Function TriggerDateTimeSunrise(ByVal Security As Boolean) As Date
		Dim dt As Date
		Select Case mvarTriggerSubType
			Case 5, 8 ' before
				dt = gSunriseDt.Subtract(ev_offset)
			Case 6, 9 'after
				dt = gSunriseDt.Add(ev_offset)
			Case Else ' no offset
				dt = gSunriseDt
		End Select
		' apply security offset
		If (Security) Then
			dt = dt.AddMinutes(security_offset)
		End If
		Return dt
	End Function
	
	''' <summary>
	''' Mirrors TriggerDateTimeSunrise using gSunsetDt. Example: sunset 19:45, subtype 9, offset
	''' 00:30 gives 20:15, plus security_offset minutes when Security is set.
	''' </summary>
	Private Function TriggerDateTimeSunset(ByVal Security As Boolean) As Date
		Dim dt As Date
		Select Case mvarTriggerSubType
			Case 5, 8 ' before
				dt = gSunsetDt.Subtract(ev_offset)
			Case 6, 9 'after
				dt = gSunsetDt.Add(ev_offset)
			Case Else ' no offset
				dt = gSunsetDt
		End Select
		' apply security offset
		If (Security) Then
			dt = dt.AddMinutes(security_offset)
		End If
		Return dt
	End Function
	
	''' <summary>
	''' Parses URL-encoded form data and keeps only keys whose decoded control info matches this
	''' trigger's group and TriggerID. It writes ev_time during the loop and applies the offset
	''' after it. The return value is the accumulated error text, so an empty string means success
	''' or no data.
	''' </summary>
	Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
		If (StringIsNullOrEmpty(Data)) Then Return ""
		Dim nv As System.Collections.Specialized.NameValueCollection
		Dim stb As New System.Text.StringBuilder
		Dim objInfo As eventsPageBuilder.EventWebControlInfo
		
		Dim name As String
		Dim value As String
		
		Dim sOffset As String = ""
		Dim bOffset As Boolean = False
		Try
			' HttpUtility.ParseQueryString URL-decodes both keys and values into a
			' NameValueCollection.
			nv = System.Web.HttpUtility.ParseQueryString(Data)
			If (nv IsNot Nothing) Then
				If (nv.Count > 0) Then
					For index As Integer = 0 To nv.Count - 1
						
						name = nv.GetKey(index)
						value = nv.Item(name).Trim
						If (StringIsNullOrEmpty(value)) Then value = ""
						' The bare "id" key is skipped because it names the object itself rather
						' than a control.
						If Not StringIsNullOrEmpty(name) AndAlso name.Trim <> "id" Then
							
							objInfo = eventsPageBuilder.Util_Get_Control_Info(name.Trim)
							
							' Both the group ID and the trigger ID must match, so controls for
							' other triggers posted on the same page are ignored.
							If (objInfo.Decoded) AndAlso ((objInfo.EventTriggerGroupID = mvarTriggerGroupID) And (objInfo.TriggerORActionID = TriggerID)) Then
								
								Select Case objInfo.Name_or_ID
									Case "evTime"
										' An empty time field leaves the current ev_time
										' unchanged.
										If StringIsNullOrEmpty(value) Then Continue For
										Try
											' TryParse writes straight into ev_time. On failure it
											' stores the default Date, so a badly formatted entry
											' also leaves the trigger unconfigured.
											If Date.TryParse(value.Trim, ev_time) = False Then
												stb.Append("Time value of " & value & " is not formatted properly.")
											End If
										Catch ex As Exception
											stb.Append("Exception parsing the value entered (" & value & "): " & ex.Message)
										End Try
									Case "Offset"
										If Not StringIsNullOrEmpty(value) Then
											' Only the offset text is captured here. If several
											' matching Offset keys arrive, the last non-empty one
											' is kept.
											sOffset = value.Trim
											bOffset = True
										End If
									Case Else
										'Not ours
								End Select
							End If 'our object
						End If 'have name and not the object id itself
					Next
				End If 'have items
			End If 'nv
			If (bOffset) And Not StringIsNullOrEmpty(sOffset) Then
				Try
					' A failed TimeSpan.TryParse stores TimeSpan.Zero in ev_offset, which
					' TriggerConfigured then reports as unconfigured.
					If TimeSpan.TryParse(sOffset, ev_offset) = False Then
						stb.Append("Time value of " & sOffset & " is not formatted properly.")
					End If
				Catch ex As Exception
					stb.Append("Exception parsing the value entered (" & sOffset & "): " & ex.Message)
				End Try
			End If
		Catch ex As Exception
		End Try
		Return stb.ToString
	End Function

	''' <summary>
	''' Wraps a time in styled parentheses and puts Append inside the closing one. Example: 6:17 AM
	''' with the security suffix renders as "(6:17 AM (S))".
	''' </summary>
	Private Function tfmt(ByVal dt As Date, ByVal Append As String) As String
		If Append Is Nothing Then Append = ""
		Dim s As String = ""
		s &= HTML_Font("", "", "event_Txt_Selection") & "(</font>"
		s &= HTML_Font("", "", "event_Txt_Option")
		If mvarCondition Then
			s &= dt.ToShortTimeString
		Else
			s &= dt.ToLongTimeString
		End If
		s &= "</font>"
		s &= Append
		s &= HTML_Font("", "", "event_Txt_Selection") & ")</font>"
		Return s
	End Function
	
	''' <summary>
	''' Produces the read-only summary line. The string s is built once from ev_time: it is rounded
	''' to the minute or second by Condition and shifted by the security offset in security mode. It
	''' is used by subtypes 1 to 3 and 12 to 15, while the sunrise and sunset subtypes show the
	''' computed time through tfmt.
	''' </summary>
	Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
		Dim stb As New System.Text.StringBuilder
		Dim dt As Date = Nothing
		Dim rdt As Date
		Dim s As String = ""
		Dim security As Boolean = False
		Dim sSec As String = ""
		
		Try
			Dim objEvent As EventClass = Nothing
			Try
				objEvent = EventManager.GetEvent(evRef)
			Catch
				objEvent = Nothing
			End Try
			If (objEvent IsNot Nothing) Then
				If objEvent.MiscCheck(evMISC.SECURITY) Then security = True
			End If
			
			' Make sure we have a security offset set
			If (security) And (security_offset < 1) Then SetSecOffset(Me)
			
			rdt = ev_time
			' Rounding matches the resolution TriggerTrue uses, so the shown time agrees with how
			' it will be compared.
			If mvarCondition Then
				rdt = DateTimeRound(rdt, DateInterval.Minute, False)
			Else
				rdt = DateTimeRound(rdt, DateInterval.Second, False)
			End If
			If security Then
				sSec = " " & HTML_Font("", "", "event_Txt_String") & "(S)</font>"
			End If
			' The offset is added only when both global security mode and the event's security
			' flag are on. Example: 22:00 with an offset of 12 shows as 22:12.
			If gSecurityMode And security Then
				rdt = rdt.Add(TimeSpan.FromMinutes(security_offset))
			End If
			If mvarCondition Then
				s = rdt.ToShortTimeString
			Else
				s = rdt.ToLongTimeString
			End If
		Catch
			' On failure the warning is logged and s stays empty, so the summary still renders
			' without a time.
			WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString() & ": " & EventName(evRef), "", 0, "HomeSeer", 0, True)
		End Try
		
		Try
			Select Case mvarTriggerSubType
				Case 1 ' Time is ...
					stb.Append("The time is at " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 2 ' Time is before ...
					stb.Append("The time is before " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 3 ' Time is after ...
					stb.Append("The time is after " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 4, 7 'sunrise, sunset message
					If mvarTriggerSubType = 4 Then
						stb.Append("The time is sunrise. ")
						dt = TriggerDateTimeSunrise(security And gSecurityMode)
						stb.Append(tfmt(dt, sSec))
					Else
						stb.Append("The time is sunset. ")
						dt = TriggerDateTimeSunset(security And gSecurityMode)
						stb.Append(tfmt(dt, sSec))
					End If
				Case 5
					stb.Append("The time is ")
					' FormatTimeSpan receives Not Condition as its second argument, following the
					' same resolution switch as the pickers.
					stb.Append(HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
					stb.Append(" before sunrise. ")
					dt = TriggerDateTimeSunrise(security And gSecurityMode)
					stb.Append(tfmt(dt, sSec))
				
				Case 6
					stb.Append("The time is ")
					stb.Append(HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
					stb.Append(" after sunrise. ")
					dt = TriggerDateTimeSunrise(security And gSecurityMode)
					stb.Append(tfmt(dt, sSec))
				
				Case 8
					stb.Append("The time is ")
					stb.Append(HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
					stb.Append(" before sunset. ")
					dt = TriggerDateTimeSunset(security And gSecurityMode)
					stb.Append(tfmt(dt, sSec))
				
				Case 9
					stb.Append("The time is ")
					stb.Append(HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(ev_offset, IIf(mvarCondition, False, True), True, False) & "</font>")
					stb.Append(" after sunset. ")
					dt = TriggerDateTimeSunset(security And gSecurityMode)
					stb.Append(tfmt(dt, sSec))
				
				Case 10
					stb.Append("The time is daytime (after sunrise, before sunset)." & sSec)
				
				Case 11
					stb.Append("The time is nighttime (after sunset, before sunrise)." & sSec)
				
				Case 12 ' Time is before sunrise, but after ...
					stb.Append("The time is before sunrise, but after " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 13 ' Time is before sunset, but after ...
					stb.Append("The time is before sunset, but after " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 14 ' Time is after sunrise, but before ...
					stb.Append("The time is after sunrise, but before " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				Case 15 ' Time is after sunset, but before ...
					stb.Append("The time is after sunset, but before " & HTML_Font("", "", "event_Txt_Selection") & s & "</font>" & sSec)
				
				' Unknown subtypes give an empty summary.
				Case Else
					Return ""
			End Select
		Catch
		End Try
		Return stb.ToString
	End Function
	
	''' <summary>
	''' Omitted from JSON when False, and set to False when absent on read.
	''' </summary>
	<System.ComponentModel.DefaultValue(False), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
	Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
		Get
			Condition = mvarCondition
		End Get
		Set(ByVal Value As Boolean)
			mvarCondition = Value
		End Set
	End Property
	
	''' <summary>
	''' Evaluates the rule at TimeVal rather than the current clock. The order is: lock, find the
	''' owner (False if missing), skip during catch-up unless INCLUDE_PF is set, ensure a security
	''' offset, reduce both times to rounded time of day, shift CheckVal for security, compute
	''' sunrise and sunset, gate on Condition, then dispatch by subtype.
	''' </summary>
	Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
		' tests for true state of this trigger
		' Special condition.  Date came by argument rather than DateNow
		If TriggerTrueTimeLock Is Nothing Then
			TriggerTrueTimeLock = New Object
		End If
		' The lock serializes concurrent evaluations of this instance, including the SetSecOffset
		' call that can write security_offset.
		SyncLock TriggerTrueTimeLock
			Dim CheckVal As TimeSpan
			Dim CheckTime As TimeSpan
			Dim secure As Boolean = False

			Dim ownerEvent As EventClass = Nothing

			Try
				ownerEvent = EventManager.GetEvent(evRef)
			Catch
				ownerEvent = Nothing
			End Try
		
			' A trigger whose owning event cannot be found never fires.
			If (ownerEvent Is Nothing) Then Return False
			
			' Don't evaluate any time triggers if is catching up and the PF flag is not set
			If (gCatchingUp) AndAlso Not ownerEvent.MiscCheck(evMISC.INCLUDE_PF) Then Return False

			' Determine if we are in security mode for this event
			secure = False
			If ownerEvent.MiscCheck(evMISC.SECURITY) Then secure = True
			
			' Make sure we have a security offset set
			If (secure) And (security_offset < 1) Then SetSecOffset(Me)
			
			Try
				Try
					' Only the time of day is kept, so dates are ignored. A parse failure is
					' logged as a warning and returns False.
					CheckVal = Date.Parse(ev_time).TimeOfDay
					CheckTime = Date.Parse(TimeVal).TimeOfDay
					If (mvarCondition) Then
						' Only check setting against minutes
						CheckVal = TimeSpanRound(CheckVal, DateInterval.Minute, True, False)
						CheckTime = TimeSpanRound(CheckTime, DateInterval.Minute, True, False)
					Else
						' Checking setting to the second
						CheckVal = TimeSpanRound(CheckVal, DateInterval.Second, True, False)
						CheckTime = TimeSpanRound(CheckTime, DateInterval.Second, True, False)
					End If
				Catch
					WriteMon("Warning", "Incorrect trigger date/time format in event Val=" & ev_time.ToString() & ": " & EventName(ownerEvent), "", 0, "HomeSeer", 0, True)
					Return False
				End Try
				
				If (secure) And (gSecurityMode) Then
					CheckVal = CheckVal.Add(TimeSpan.FromMinutes(security_offset))
				End If
			
				' Both values already include ev_offset for subtypes 5, 6, 8 and 9, plus the
				' security offset when it applies, and are rounded to the second.
				Dim sSunrise As TimeSpan = TimeSpanRound(SunriseFix(secure And gSecurityMode).TimeOfDay, DateInterval.Second, True, False)
				Dim sSunset As TimeSpan = TimeSpanRound(SunsetFix(secure And gSecurityMode).TimeOfDay, DateInterval.Second, True, False)
			
				Select Case mvarTriggerSubType
					Case 2, 3, 10, 11, 12, 13, 14, 15
						' The range subtypes are False whenever Condition is False, which matches
						' TriggerConfigured.
						If mvarCondition = False Then Return False
				End Select

				Select Case mvarTriggerSubType
				Case 1 ' Time is
					' Matches only when both times are equal after rounding to the same
					' resolution.
					If TimeSpan.Equals(CheckVal, CheckTime) Then Return True
				Case 2 ' Time is Before 
					If mvarCondition Then
						' The comparison is strict, so the configured time itself is not "before";
						' the same holds for "after" below.
						If CheckTime.Subtract(CheckVal).TotalMinutes < 0 Then Return True
					Else
						If CheckTime.Subtract(CheckVal).TotalSeconds < 0 Then Return True
					End If
				Case 3 ' Time is After 
					If mvarCondition Then
						If CheckTime.Subtract(CheckVal).TotalMinutes > 0 Then Return True
					Else
						If CheckTime.Subtract(CheckVal).TotalSeconds > 0 Then Return True
					End If
				Case 4 ' Time is Sunrise
					If mvarCondition Then
						' Convert.ToInt32 rounds the Double to the nearest whole minute or second.
						' Subtypes 5 and 6 share this test because sSunrise already carries the
						' offset. Example: sunrise 06:30 with subtype 6 and offset 00:15 matches
						' at 06:45.
						If Convert.ToInt32(sSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 5 ' Time is Sunrise  minus...
					If mvarCondition Then
						If Convert.ToInt32(sSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 6 ' Time is Sunrise plus...
					If mvarCondition Then
						If Convert.ToInt32(sSunrise.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunrise.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 7 ' Time is Sunset
					If mvarCondition Then
						If Convert.ToInt32(sSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 8 ' Time is Sunset  minus...
					If mvarCondition Then
						If Convert.ToInt32(sSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 9 ' Time is Sunset plus...
					If mvarCondition Then
						If Convert.ToInt32(sSunset.TotalMinutes) = Convert.ToInt32(TimeVal.TimeOfDay.TotalMinutes) Then Return True
					Else
						If Convert.ToInt32(sSunset.TotalSeconds) = Convert.ToInt32(TimeVal.TimeOfDay.TotalSeconds) Then Return True
					End If
				Case 10 ' Time is 'daytime' (after sunrise, before sunset)
					CheckTime = TimeSpanRound(DateTime.Parse(TimeVal).TimeOfDay, DateInterval.Second, True, False)
					' Sunrise is inclusive and sunset exclusive. Example: with sunrise 06:30:00
					' and sunset 19:45:00, 06:30:00 is True and 19:45:00 is False.
					If CheckTime.Subtract(sSunrise).TotalSeconds >= 0 AndAlso CheckTime.Subtract(sSunset).TotalSeconds < 0 Then Return True
				
				Case 11 ' Time is 'nighttime' (after sunset, before sunrise)
					CheckTime = TimeSpanRound(DateTime.Parse(TimeVal).TimeOfDay, DateInterval.Second, True, False)
					' Night wraps midnight, so either test alone is enough. Example: with sunset
					' 19:45, both 23:00 and 03:00 return True.
					If CheckTime.Subtract(sSunset).TotalSeconds >= 0 Then Return True
					If CheckTime.Subtract(sSunrise).TotalSeconds < 0 Then Return True
					
				Case 12 ' Time is before sunrise, but after ... 
					If mvarCondition Then
						' Both bounds are strict, so this matches between CheckVal and sunrise.
						' Example: with CheckVal 04:00 and sunrise 06:30, 05:00 is True and 04:00
						' is False.
						If CheckTime.Subtract(sSunrise).TotalMinutes < 0 Then
							If CheckTime.Subtract(CheckVal).TotalMinutes > 0 Then Return True
						End If
					Else
						If CheckTime.Subtract(sSunrise).TotalSeconds < 0 Then
							If CheckTime.Subtract(CheckVal).TotalSeconds > 0 Then Return True
						End If
					End If
				
				Case 13 ' Time is before sunset, but after ...
					If mvarCondition Then
						' This is the same window shape as subtype 12, bounded above by sunset
						' instead of sunrise.
						If CheckTime.Subtract(sSunset).TotalMinutes < 0 Then
							If CheckTime.Subtract(CheckVal).TotalMinutes > 0 Then Return True
						End If
					Else
						If CheckTime.Subtract(sSunset).TotalSeconds < 0 Then
							If CheckTime.Subtract(CheckVal).TotalSeconds > 0 Then Return True
						End If
					End If
					
				Case 14 ' Time is after sunrise, but before ...
					If mvarCondition Then
						' This matches strictly after sunrise and strictly before CheckVal, so a
						' CheckVal at or before sunrise never matches.
						If CheckTime.Subtract(sSunrise).TotalMinutes > 0 Then
							If CheckTime.Subtract(CheckVal).TotalMinutes < 0 Then Return True
						End If
					Else
						If CheckTime.Subtract(sSunrise).TotalSeconds > 0 Then
							If CheckTime.Subtract(CheckVal).TotalSeconds < 0 Then Return True
						End If
					End If
				
				Case 15 ' Time is after sunset, but before ...
					If mvarCondition Then
						' Both comparisons use the same day's time of day, so a match needs a
						' CheckVal later than sunset; a time past midnight never satisfies this
						' case.
						If CheckTime.Subtract(sSunset).TotalMinutes > 0 Then
							If CheckTime.Subtract(CheckVal).TotalSeconds < 0 Then Return True
						End If
					Else
						If CheckTime.Subtract(sSunset).TotalSeconds > 0 Then
							If CheckTime.Subtract(CheckVal).TotalSeconds < 0 Then Return True
						End If
					End If
				End Select
				' Any subtype whose test did not return True, including unknown subtypes, ends
				' here as False.
				Return False
			Catch Ex As Exception
				' Unexpected errors are logged and treated as not firing.
				WriteMon("Error", "Exception evaluating TIME trigger: " & Ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			End Try
		End SyncLock
	End Function
	
	''' <summary>
	''' Gives the same result as TriggerDateTimeSunrise, with the security minutes added through
	''' DateAdd. If the arithmetic throws, for example by leaving the Date range, it logs the error
	''' and returns gSunriseDt without any offsets.
	''' </summary>
	Private Function SunriseFix(ByVal Security As Boolean) As Date
		Try
			Dim dt As Date
			Select Case mvarTriggerSubType
				Case 5, 8 ' before
					dt = gSunriseDt.Subtract(ev_offset)
				Case 6, 9 'after
					dt = gSunriseDt.Add(ev_offset)
				Case Else ' no offset
					dt = gSunriseDt
			End Select

			' apply security offset if needed
			If (Security) Then dt = DateAdd(DateInterval.Minute, security_offset, dt)

			Return dt
		Catch Ex As Exception
			WriteMon("Error", "Exception calculating real time from Sunrise offset: " & Ex.Message, "", 0, "HomeSeer", 0, True)

			' Return the default sunrise time
			Return gSunriseDt
		End Try
	End Function
	
	''' <summary>
	''' Mirrors SunriseFix for sunset. On an exception it falls back to gSunsetDt without the
	''' ev_offset or security shift.
	''' </summary>
	Private Function SunsetFix(ByVal Security As Boolean) As Date
		Try
			Dim dt As Date
			Select Case mvarTriggerSubType
				Case 5, 8 ' before
					dt = gSunsetDt.Subtract(ev_offset)
				Case 6, 9 'after
					dt = gSunsetDt.Add(ev_offset)
				Case Else ' no offset
					dt = gSunsetDt
			End Select
			
			' apply security offset if needed
			If (Security) Then dt = DateAdd(DateInterval.Minute, security_offset, dt)
			
			Return dt
		Catch Ex As Exception
			WriteMon("Error", "Exception calculating real time from Sunset offset: " & Ex.Message, "", 0, "HomeSeer", 0, True)
			
			' Return the default sunset time
			Return gSunsetDt
		End Try
	End Function
End Class
End Namespace

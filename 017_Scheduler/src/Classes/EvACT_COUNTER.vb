' Implements a scheduler event action that changes a named counter by incrementing or decrementing
' it (by one or by a value), resetting it, or setting it to a value. BuildUI and
' BuildCounterNameSelect render the configuration controls from the event manager's counter list.
' ProcessPostUI reads the posted form data back into the action type, amount and counter name, and
' can create or rename counters along the way. ActionConfigured validates that state and mirrors
' the result into the ACTION_CONFIGURED misc bit. Handle applies the action to every counter whose
' name matches and queues a counter trigger evaluation after each change.
Imports System.Web
Imports Scheduler.clsJQuery
Imports System.Text
Imports HomeSeerAPI
Imports System.Web.UI.WebControls
Imports System.Net.WebRequestMethods
Imports System.IO.Compression
Imports Scheduler.Classes.DeviceTriggers
Imports Newtonsoft.Json


Namespace Classes

	<Serializable()>
	Public Class EvACT_COUNTER
		Implements EvAct_BASE


		Dim mvarevref As Integer ' reference to the master action in the action collection

		Dim mvaraction_order As Integer

		Dim mvarTriggerGroupID As Int16
		''' <summary>
		''' Bit flags of evActMISC, combined with Or and cleared with And Not; ActionConfigured
		''' keeps the ACTION_CONFIGURED bit in step with its own result.
		''' </summary>
		Dim mvar_aMisc As UInt32

		<Serializable()>
		Public Enum COUNTER_ACTION_TYPE
			''' <summary>
			''' Numbering starts at 1, so 0 and -1 are not defined members; Enum.IsDefined checks
			''' elsewhere rely on this to detect that no action has been chosen.
			''' </summary>
			Increment = 1
			Decrement
			IncrementByValue
			DecrementByValue
			Reset
			ResetToValue
		End Enum

		Dim mvarMessage As String = ""
		Dim mvarActionAdvanced As Boolean

		Dim mvarCName As String = ""
		''' <summary>
		''' -1 is not a defined member, so a new action reports itself unconfigured and the action
		''' dropdown shows its "(Select Action)" placeholder.
		''' </summary>
		Public CounterAction As COUNTER_ACTION_TYPE = -1

		<JsonIgnore()>
		Public Property UIMessage As String Implements EvAct_BASE.UIMessage
			Get
				' Null is turned into an empty string here and in the setter, so callers never
				' receive Nothing.
				If (mvarMessage Is Nothing) Then mvarMessage = ""
				Return mvarMessage
			End Get
			Set(value As String)
				If value Is Nothing Then
					mvarMessage = ""
				Else
					mvarMessage = value
				End If
			End Set
		End Property


		''' <summary>
		''' The amount for the by-value and set-to-value actions; mvarValueSet tells an entered 0
		''' apart from no entry at all.
		''' </summary>
		Dim mvarValue As Double
		''' <summary>
		''' Set True only by the CounterActionValue setter; cleared in ProcessPostUI when the action
		''' switches to one that takes no value.
		''' </summary>
		Dim mvarValueSet As Boolean = False

		ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
			Get
				Return "Control a Counter"
			End Get
		End Property

		Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck

			' The bitwise And is nonzero when any bit of CheckMisc is set, and VB turns nonzero
			' into True; for example Misc 5 checked against 4 gives 4, so True.
			If (mvar_aMisc And CheckMisc) Then Return True
			Return False

		End Function

		Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
			mvar_aMisc = mvar_aMisc Or Misc
		End Sub

		Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
			' And Not clears only the given bits, for example 5 And Not 4 leaves 1.
			mvar_aMisc = mvar_aMisc And Not Misc
		End Sub

		Public Property Misc As UInt32 Implements EvAct_BASE.Misc
			Get
				Return mvar_aMisc
			End Get
			Set(ByVal Value As UInt32)
				mvar_aMisc = Value
			End Set
		End Property

		''' <summary>
		''' reference to the master action (collection of triggers/actions)
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Property evRef() As Integer Implements EvAct_BASE.evRef
			Get
				Return mvarevref
			End Get
			Set(ByVal value As Integer)
				mvarevref = value
			End Set
		End Property

		''' <summary>
		''' With DefaultValue(0) and IgnoreAndPopulate, Json.NET omits the property when it is 0 and
		''' fills in 0 when it is missing on read.
		''' </summary>
		<System.ComponentModel.DefaultValue(0)>
		<JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
		Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
			Get
				Return mvaraction_order
			End Get
			Set(ByVal value As Integer)
				mvaraction_order = value
			End Set
		End Property


		Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
			Get
				Return ACTION_TYPE.ACTION_COUNTER
			End Get
		End Property

		''' <summary>
		''' Always reports advanced mode; the setter discards whatever is assigned.
		''' </summary>
		Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
			Get
				Return True
			End Get
			Set(value As Boolean)
			End Set
		End Property

		Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
			Get
				' Reading this property has a side effect: it sets or clears the ACTION_CONFIGURED
				' bit in Misc. Reset needs no value, so it matches no case below and stays True.
				Dim bResult As Boolean = True

				If String.IsNullOrEmpty(Me.CounterName) Then
					bResult = False
				ElseIf Not [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) Then
					bResult = False
				Else
					Select Case CounterAction
						Case COUNTER_ACTION_TYPE.Increment, COUNTER_ACTION_TYPE.Decrement
							' fine
						Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
							If Not mvarValueSet Then bResult = False
						Case COUNTER_ACTION_TYPE.ResetToValue
							If Not mvarValueSet Then bResult = False
					End Select
				End If

				If bResult Then
					Me.Misc_Set(EvActMISC.ACTION_CONFIGURED)
				Else
					Me.Misc_Clear(EvActMISC.ACTION_CONFIGURED)
				End If
				Return bResult

			End Get
		End Property
		''' <summary>
		''' Constructor
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()

		End Sub

		''' <summary>
		''' Builds and returns the user interface needed to fully configure this action.
		''' </summary>
		''' <returns>String containing the HTML and embedded script to configure the action</returns>
		''' <remarks></remarks>
		Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI

			' sUnique is an identifier attached to all the controls to
			' make them unique on the web page.

			' do not change it.

			Dim stb As New StringBuilder

			Try

				' add select altchange status is configured
				stb.Append(BuildCounterNameSelect(sUnique) & vbCrLf)

				' With no counters, only the name overlay is emitted; the action dropdown and
				' value box stay hidden until a counter exists.
				Dim counters() As clsCOUNTER = Global_Vars2.EventManager.GetCounters

				If counters Is Nothing Then Exit Try
				If counters.Count < 1 Then
					Exit Try
				End If

				stb.Append(BuildCounterActionSelect(sUnique) & vbCrLf)

				Select Case CounterAction
					' The value box appears only for the three actions that take an amount; it
					' shows empty text until a value has been entered, so a default 0 is not shown
					' as a real entry.
					Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue, COUNTER_ACTION_TYPE.ResetToValue
						Dim txt1 As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", IIf(Me.mvarValueSet, CounterActionValue.ToString, ""), "Events", 8, True)
						txt1.dialogCaption = "Counter Value"
						stb.Append(txt1.Build() & vbCrLf)

				End Select

			Catch ex As Exception
				WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)

			End Try

			Return stb.ToString

		End Function

		''' <summary>
		''' Each option's value is the enum's integer, for example "Set Counter to..." posts "6",
		''' which ProcessPostUI parses back; autoPostBack makes a new choice post at once, so
		''' BuildUI can redraw with or without the value box.
		''' </summary>
		Private Function BuildCounterActionSelect(ByVal sUnique As String) As String

			Dim ddl As New clsJQuery.jqDropList("CounterAction" & sUnique, "Events", True)
			Dim IsDefined As Boolean = False
			If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) Then
				IsDefined = True
			End If

			ddl.autoPostBack = True

			If Not IsDefined Then
				' The placeholder posts "0", which is not a defined member, so ProcessPostUI
				' ignores it.
				ddl.AddItem("(Select Action)", "0", True)
			End If

			Dim bSelected As Boolean
			For Each o In [Enum].GetValues(GetType(COUNTER_ACTION_TYPE))
				Dim eAct As COUNTER_ACTION_TYPE = o
				If eAct = Me.CounterAction Then
					bSelected = True
				Else
					bSelected = False
				End If

				' the Value is the actual enumerated value, as a string
				Select Case eAct
					Case COUNTER_ACTION_TYPE.Increment
						ddl.AddItem("Increment Counter", Convert.ToInt32(eAct).ToString, bSelected)
					Case COUNTER_ACTION_TYPE.Decrement
						ddl.AddItem("Decrement Counter", Convert.ToInt32(eAct).ToString, bSelected)
					Case COUNTER_ACTION_TYPE.IncrementByValue
						ddl.AddItem("Increment Counter by...", Convert.ToInt32(eAct).ToString, bSelected)
					Case COUNTER_ACTION_TYPE.DecrementByValue
						ddl.AddItem("Decrement Counter by...", Convert.ToInt32(eAct).ToString, bSelected)
					Case COUNTER_ACTION_TYPE.Reset
						ddl.AddItem("Reset Counter", Convert.ToInt32(eAct).ToString, bSelected)
					Case COUNTER_ACTION_TYPE.ResetToValue
						ddl.AddItem("Set Counter to...", Convert.ToInt32(eAct).ToString, bSelected)

				End Select

			Next

			Return ddl.Build

		End Function


		''' <summary>
		''' Data is URL-encoded name=value pairs. Each key is decoded by Util_Get_Control_Info, and
		''' only keys carrying this ActionID are acted on. The returned text holds any user
		''' messages; an empty string means nothing to report.
		''' </summary>
		Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI

			' ActionID tells you which action in the master action (collection of triggers/actions)
			' that this particular UI is being handled for.  Necessary
			' if you have more than one action configured on this web page.

			' do not change it.

			If StringIsNullOrEmpty(Data) Then Return ""

			Dim parts As Collections.Specialized.NameValueCollection
			Dim stb As New StringBuilder
			Try
				parts = HttpUtility.ParseQueryString(Data)
				Dim ctrlName As String
				Dim ctrlValue As String
				Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo
				Dim bOK As Boolean = True
				Dim sNewValue As String = ""
				Dim bNewName As Boolean = False
				Dim sOldName As String = ""
				Dim sSelectedName As String = ""

				Dim bDoSave As Boolean = False

				If Not parts Is Nothing Then
					If parts.Count > 0 Then

						For i As Integer = 0 To parts.Count - 1

							ctrlName = parts.GetKey(i)
							ctrlValue = parts(ctrlName).Trim
							If ctrlValue Is Nothing Then ctrlValue = ""

							If Not StringIsNullOrEmpty(ctrlName) Then

								' The "id" key is page bookkeeping, not one of this action's
								' controls.
								If ctrlName.Trim = "id" Then Continue For

								ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(ctrlName.Trim)

								If ctrlInfo.Decoded Then
									If ctrlInfo.TriggerORActionID <> ActionID Then
										Continue For
									End If
								Else
									Continue For
								End If

								Select Case ctrlInfo.Name_or_ID

									Case "SaveCounters"
										bDoSave = True

									Case "CounterAction"

										If StringIsNullOrEmpty(ctrlValue.Trim) Then Continue For
										' The numeric check and the IsDefined test below drop the
										' placeholder "0" and out-of-range numbers such as "7",
										' leaving the previous action in place.
										If Not IsNumeric(ctrlValue) Then Continue For
										Dim evAct As COUNTER_ACTION_TYPE = -1
										Try
											evAct = Convert.ToInt32(ctrlValue.Trim())
										Catch
											evAct = -1
										End Try
										If Not [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), evAct) Then Continue For
										Me.CounterAction = evAct

										Select Case evAct
											Case COUNTER_ACTION_TYPE.Increment, COUNTER_ACTION_TYPE.Decrement, COUNTER_ACTION_TYPE.Reset
												' Clearing the flag means a later switch back to a
												' by-value action needs a value entered again before
												' ActionConfigured turns True.
												Me.mvarValueSet = False
											Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
												' Keeps the amount non-negative, because the action
												' type gives the direction. For example, -5 becomes
												' 5. The field is set directly, so the value is not
												' marked as set.
												Me.mvarValue = Math.Abs(Me.mvarValue)
										End Select

									Case "CounterValue"
										If StringIsNullOrEmpty(ctrlValue.Trim) Then Continue For
										If ctrlValue.Contains("(") Then Continue For
										Try
											' Val reads the leading number and yields 0 when there
											' is none, for example "12abc" gives 12 and "abc"
											' gives 0, which still counts as an entered value. The
											' by-value actions then store the absolute amount, so
											' -3 becomes 3; ResetToValue keeps negatives.
											Me.CounterActionValue = Val(ctrlValue.Trim)
											Select Case Me.CounterAction
												Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
													Me.CounterActionValue = Math.Abs(Me.CounterActionValue)
											End Select
										Catch ex As Exception
											Me.mvarValueSet = False
										End Try

									Case "CounterNameSelect", "CounterNameSelectTOO"
										If StringIsNullOrEmpty(ctrlValue.Trim) Then Continue For
										If ctrlValue.Contains("(") Then Continue For
										' Once a counter has been created earlier in this same
										' post, later name selections are skipped; selections read
										' before it are still held in sOldName or sSelectedName.
										If bNewName Then Continue For ' trumps
										Dim uCounter As clsCOUNTER = Nothing
										Try
											uCounter = Global_Vars2.EventManager.CounterGet(ctrlValue.Trim)
										Catch ex As Exception
											uCounter = Nothing
										End Try

										If uCounter Is Nothing Then Continue For
										' The two control names feed separate variables, so the
										' choice between them is made after the loop.
										If ctrlInfo.Name_or_ID = "CounterNameSelect" Then
											sOldName = uCounter.CounterName
										Else
											sSelectedName = uCounter.CounterName
										End If

									Case "CounterRename"
										If StringIsNullOrEmpty(ctrlValue.Trim) Then Continue For
										If ctrlValue.Contains("(") Then Continue For
										sNewValue = ctrlValue

									Case "NewCounter"
										If StringIsNullOrEmpty(ctrlValue.Trim) Then Continue For
										If ctrlValue.Contains("(") Then Continue For
										' Any posted new-counter name turns off the rename step
										' below, even when creation then fails.
										bOK = False
										Try

											' A duplicate name is refused with a message, and the
											' action's counter name stays as it was.
											If Global_Vars2.EventManager.CounterExists(ctrlValue.Trim) Then
												stb.Append("The new counter name provided (" & ctrlValue.Trim & ") already exists as a counter.  Please choose another.")
												Exit Try
											End If

											Dim cCounter As New clsCOUNTER(ctrlValue.Trim)

											If Global_Vars2.EventManager.AddCounter(cCounter) Then
												' The action now points at the counter it just
												' created.
												Me.mvarCName = cCounter.CounterName
												bNewName = True
											Else
												stb.Append("Failed to add the new counter to the system.  Please try again.")
												Exit Try
											End If

										Catch ex As Exception

										End Try

								End Select

							End If

						Next

						' When SaveCounters was posted, the second selection wins; otherwise the
						' CounterNameSelect choice is used. If neither was read, the name is left
						' unchanged, for example as the name of a counter just created.
						If bDoSave And Not String.IsNullOrEmpty(sSelectedName) Then
							Me.mvarCName = sSelectedName
						ElseIf Not String.IsNullOrEmpty(sOldName) Then
							Me.mvarCName = sOldName
						End If


					End If

				End If

				' A rename runs only when no new counter was requested and this action already
				' names a counter. The event manager renames the counter first, then this action
				' takes the new name; an existing target name gets a message and no change.
				If bOK Then
					' change requested?
					If Not StringIsNullOrEmpty(sNewValue) Then
						Try
							If Global_Vars2.EventManager.CounterExists(sNewValue.Trim) Then
								stb.Append("The counter name " & sNewValue.Trim & " already exists.  Please choose another.")
								Exit Try
							End If

							Dim sOldValue As String = ""
							If Not StringIsNullOrEmpty(Me.mvarCName) Then
								sOldValue = Me.mvarCName
								If Not StringIsNullOrEmpty(sOldValue) Then
									Global_Vars2.EventManager.CounterRename(sOldValue.Trim, sNewValue.Trim)
									Me.mvarCName = sNewValue.Trim
								End If
							End If
						Catch ex As Exception
							stb.Append("Exception processing counter rename: " & ex.Message)
						End Try
					End If

				End If

			Catch ex As Exception
				WriteMon("Error", "Exception in (Counter Action)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in (Counter Action)/Process Post UI: " & ex.Message)

			End Try

			Return stb.ToString

		End Function

		Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
			' Produces the same text as FormatUI.
			Return FormatUI()
		End Function

		''' <summary>
		''' Returns a string that ellequently describes the action, for display to the user.
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI

			Dim stb As New StringBuilder
			Try
				' An undefined action such as -1 matches no case and yields an empty string.
				Select Case Me.CounterAction
					Case COUNTER_ACTION_TYPE.Increment
						stb.Append("Increment counter " & Me.CounterName)
					Case COUNTER_ACTION_TYPE.Decrement
						stb.Append("Decrement counter " & Me.CounterName)
					Case COUNTER_ACTION_TYPE.IncrementByValue
						stb.Append("Increment counter " & Me.CounterName & " by " & Me.CounterActionValue.ToString)
					Case COUNTER_ACTION_TYPE.DecrementByValue
						stb.Append("Decrement counter " & Me.CounterName & " by " & Me.CounterActionValue.ToString)
					Case COUNTER_ACTION_TYPE.Reset
						stb.Append("Reset counter " & Me.CounterName & " (To Zero)")
					Case COUNTER_ACTION_TYPE.ResetToValue
						stb.Append("Reset counter " & Me.CounterName & " to value " & Me.CounterActionValue.ToString)
				End Select

			Catch ex As Exception
				WriteMon("Error", "Exception in (Counter Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
				stb.Append("Exception in (Counter Action)/Format UI: " & ex.Message)

			End Try

			Return stb.ToString

		End Function

		''' <summary>
		''' Builds the counter overlay and a dropdown of counter names. The SortedList, keyed by
		''' trimmed name, orders the names, and a duplicate key throws on Add, which the inner Catch
		''' swallows, so each name appears once.
		''' </summary>
		Friend Function BuildCounterNameSelect(ByVal sUnique As String) As String
			Dim counters() As clsCOUNTER
			Dim si As New SortedList
			Dim bSelectedFound As Boolean = False
			Dim stb As New System.Text.StringBuilder
			Dim sSelectedCounter As String = ""

			Try

				If Not String.IsNullOrEmpty(Me.CounterName) Then sSelectedCounter = Me.CounterName

				counters = Global_Vars2.EventManager.GetCounters

				If Not counters Is Nothing Then
					If counters.Count > 0 Then

						For Each counter In counters
							If Not counter Is Nothing Then
								Try
									si.Add(counter.CounterName.Trim, counter.CounterName.Trim)
									If Not mvarCName Is Nothing Then
										' This match is case-sensitive, while the option marking
										' below ignores case.
										If counter.CounterName.Trim = Me.CounterName.Trim Then
											bSelectedFound = True
										End If
									End If
								Catch
								End Try
							End If
						Next
					End If
				End If

				' The overlay is emitted even when there are no counters, so the user still has a
				' control to work with then.
				stb.Append(Web_UI_Util.CounterOverlay(sUnique, sSelectedCounter, "events", False))

				stb.Append(Web_UI_Util.AddNBSP(4))

				If si.Count > 0 Then

					stb.Append("Counter:")
					Dim ddl As New clsJQuery.jqDropList("CounterNameSelect" & sUnique, "Events", True)

					' The placeholder is offered only when the current name is not among the
					' counters, for example on a new action with an empty name.
					If Not bSelectedFound Then ddl.AddItem("(Select A Counter)", "", True)

					Dim sTest As String = ""
					For i As Integer = 0 To si.Count - 1
						sTest = CStr(si.GetByIndex(i))
						If StringIsNullOrEmpty(sTest) Then Continue For
						If bSelectedFound And sTest.Trim.ToLower = sSelectedCounter.Trim.ToLower Then
							ddl.AddItem(sTest, sTest, True)
						Else
							ddl.AddItem(sTest, sTest, False)
						End If
					Next

					stb.Append(ddl.Build)

				End If
			Catch ex As Exception
				stb.Append("Error building Counter UI: " & ex.Message)
			End Try
			Return stb.ToString
		End Function

		''' <summary>
		''' The NAME of the counter to manipulate or run the trigger on
		''' </summary>
		''' <remarks></remarks>
		Public Property CounterName() As String
			Get
				' Never returns Nothing, so callers can Trim and compare without a null check.
				If StringIsNullOrEmpty(mvarCName) Then Return ""
				Return mvarCName
			End Get
			Set(ByVal Value As String)
				If StringIsNullOrEmpty(Value) Then Value = ""
				mvarCName = Value
			End Set
		End Property

		''' <summary>
		''' If we have an increment/decrement-by-value action, this holds the
		''' amount to increment/decrement the counter.
		''' </summary>
		''' <value>The positive (always) amount to increment or decrement the referenced</value>
		''' <remarks></remarks>
		Public Property CounterActionValue() As Double
			Get
				Return mvarValue
			End Get
			Set(value As Double)
				' Any assignment through this property, including 0, marks the value as entered;
				' writing mvarValue directly does not.
				mvarValue = value
				mvarValueSet = True
			End Set
		End Property
		''' <summary>
		''' Collects every counter whose trimmed name matches this action's name ignoring case, for
		''' example "Laps " matches "laps", then applies the action to each one. Returns False when
		''' no counter matches, when enumeration or an action throws, or when the action type is
		''' undefined.
		''' </summary>
		Public Function Handle() As Boolean


			Dim l_list As New List(Of clsCOUNTER)
			Dim l_item As clsCOUNTER = Nothing

			Try
				' If GetCounters returns Nothing, For Each throws, and the Catch below turns that
				' into False.
				For Each l_item In Global_Vars2.EventManager.GetCounters

					If l_item Is Nothing Then Continue For

					If l_item.CounterName.Trim.ToLower = Me.CounterName.Trim.ToLower Then l_list.Add(l_item)
				Next
			Catch ex As Exception
				WriteMon("Error", "Exception in COUNTER ACTION enumerating events for COUNTER triggers looking for " & Me.CounterName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			End Try

			If l_list Is Nothing Then Return False
			If l_list.Count < 1 Then Return False
			Dim bResult As Boolean = True

			Try
				For Each l_item In l_list

					If l_item Is Nothing Then Continue For

					Select Case Me.CounterAction
						Case COUNTER_ACTION_TYPE.Increment
							l_item.Increment()
							' Each change queues its own trigger evaluation, so triggers watching
							' the counter see the new value; two matching counters give two
							' evaluations.
							TriggerEval()
						Case COUNTER_ACTION_TYPE.Decrement
							l_item.Decrement()
							TriggerEval()
						Case COUNTER_ACTION_TYPE.IncrementByValue
							l_item.Increment(Me.CounterActionValue)
							TriggerEval()
						Case COUNTER_ACTION_TYPE.DecrementByValue
							l_item.Decrement(Me.CounterActionValue)
							TriggerEval()
						Case COUNTER_ACTION_TYPE.Reset
							l_item.Reset()
							TriggerEval()
						Case COUNTER_ACTION_TYPE.ResetToValue
							l_item.Reset(Me.CounterActionValue)
							TriggerEval()

						Case Else
							' Reached for -1 or any other undefined action; the loop keeps going
							' but the result becomes False.
							WriteMon("Warning", "Invalid/Unknown COUNTER ACTION for counter " & Me.CounterName & " in event " & EventName(Me.evRef), "", 0, "HomeSeer", 0, True)
							bResult = False
					End Select

				Next
			Catch ex As Exception
				WriteMon("Error", "Exception in COUNTER ACTION performing action " & Me.CounterAction.ToString & " on counter " & Me.CounterName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
				Return False
			End Try

			Return bResult

		End Function

		''' <summary>
		''' Queues a counter trigger evaluation stamped with the current time and carrying this
		''' action's counter name, so triggers on that counter are re-examined.
		''' </summary>
		Private Sub TriggerEval()

			Dim pEval As New clsEventTriggerEval_COUNTER
			pEval.TimeVal = Now

			pEval.CounterName = Me.CounterName

			Trigger.TriggerEvalEnqueue(pEval, False)

		End Sub


	End Class


End Namespace

Imports System.IO
Imports System.Security.Cryptography

Imports System.Net.Sockets
Imports Scheduler.Classes
Imports Scheduler.ScheduleProcessor.clsDeviceValue
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports HomeSeer.Web

Imports Scriban
Imports Scriban.Runtime

Imports System.Runtime.InteropServices
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.Jui.Types
Imports System.Collections.Generic
Imports System.Management

Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Web.Internal

Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerUtil
Imports HomeSeerUtil.DeviceHelpers.clsDeviceValue
Imports HomeSeerUtil.EventHelpers.clsEventRef
Imports Scheduler.Enums
Imports Scheduler.EventHelpers.clsEventRef
Imports System.Drawing

Imports System.ServiceProcess

Partial Public Class hsapplication
	Inherits ScsService
	Implements _hsapplication
	Implements IHsController

#Region " Web File Functions "

#Region " IHsController Methods "

#Region " Plug-in called "

	''' <summary>
	''' Updates the configuration of an action created by a plugin.  Used to update the configuration of 
	''' an action via a javascript or the PageBuilder API or UIEventCall.
	''' </summary>
	''' <param name="plugName">The name of the plugin.</param>
	''' <param name="evRef">The event reference number.</param>
	''' <param name="actInfo">The modified TrigActInfo object of the action.</param>
	''' <returns>The result of the configuration.</returns>
	Public Function UpdatePlugAction(plugName As String, evRef As Integer, actInfo As TrigActInfo) As String Implements IHsController.UpdatePlugAction, _hsapplication.UpdatePlugAction
		' The SDK passes the modern TrigActInfo, but gHSPI works on the legacy type. The
		' action is converted before the call, and the string that gHSPI gives back is
		' returned unchanged.
		Return gHSPI.UpdatePlugAction(plugName, evRef, PluginLegacyTypeUtil.ToLegacyType(actInfo))
	End Function

	''' <summary>
	''' Updates the configuration of a triggers conditions created by this interface's PlugIn.  Used to update the configuration of 
	''' a trigger via a javascript or the PageBuilder API or UIEventCall.
	''' </summary>
	''' <param name="plugName">The name of the plugin.</param>
	''' <param name="evRef">The trigger reference number (this can be obtained from the trigger passed to doTrigger()).</param>
	''' <param name="actInfo">The modified TrigActInfo object - the UID property must match a trigger UID passed by the doAction 
	''' during creation/editing of triggers for your plug-in.</param>
	''' <returns>The result of the configuration.</returns>
	Function UpdatePlugTrigger(PlugName As String, evRef As Integer, actInfo As TrigActInfo) As String Implements IHsController.UpdatePlugTrigger, _hsapplication.UpdatePlugTrigger
		' This converts to the legacy type just as UpdatePlugAction does. The evRef and plugin
		' name are passed through unchanged.
		Return gHSPI.UpdatePlugTrigger(PlugName, evRef, PluginLegacyTypeUtil.ToLegacyType(actInfo))
	End Function


	''' <summary>
	''' This is exposed to plugins as IHsController.GetTriggersByInterface. Each legacy trigger
	''' from gHSPI is converted back to the SDK type, keeping the order gHSPI returned.
	''' </summary>
	Function GetTriggers(PIName As String) As TrigActInfo() Implements IHsController.GetTriggersByInterface, _hsapplication.GetTriggers
		Dim none = New List(Of TrigActInfo)
		Dim ret = gHSPI.GetTriggers(PIName)
		For Each trig In ret
			none.Add(PluginLegacyTypeUtil.ToModernType(trig))
		Next
		' The caller gets a new array, so changing it does not touch whatever gHSPI holds.
		Return none.ToArray
	End Function

	''' <summary>
	''' The trigger info is converted to the legacy type before gHSPI fires it for the named
	''' plugin.
	''' </summary>
	Sub TriggerFire(Plug_Name As String, TrigInfo As TrigActInfo) Implements IHsController.TriggerFire, _hsapplication.TriggerFire
		gHSPI.TriggerFire(Plug_Name, PluginLegacyTypeUtil.ToLegacyType(TrigInfo))
	End Sub

	''' <summary>
	''' This overload matches on both trigger and sub-trigger IDs. It always returns an array
	''' and never Nothing, so callers can loop over the result without a null check.
	''' </summary>
	Function TriggerMatches(pluginName As String, trigId As Integer, subTrigId As Integer) As TrigActInfo() Implements IHsController.TriggerMatches, _hsapplication.TriggerMatches
		Dim toReturn() As TrigActInfo
		Dim ret() = gHSPI.TriggerMatches(pluginName, trigId, subTrigId)
		Dim none = New List(Of TrigActInfo)
		' Both a Nothing result and a zero-length result from gHSPI become an empty array.
		If ret Is Nothing OrElse ret.Count = 0 Then
			toReturn = none.ToArray
		Else
			' Each match is converted to the SDK type in the order gHSPI returned it.
			For Each trig In ret
				none.Add(PluginLegacyTypeUtil.ToModernType(trig))
			Next
			toReturn = none.ToArray
		End If
		Return toReturn
	End Function

	''' <summary>
	''' This is exposed to plugins as IHsController.GetTriggersByType. It has the same
	''' empty-result rule as the three-argument overload.
	''' </summary>
	Function TriggerMatches(pluginName As String, trigId As Integer) As TrigActInfo() Implements IHsController.GetTriggersByType, _hsapplication.TriggerMatches
		Dim toReturn() As TrigActInfo
		Dim ret() = gHSPI.TriggerMatches(pluginName, trigId, -1) ' -1 means "Any sub trigger" 
		Dim none = New List(Of TrigActInfo)
		If ret Is Nothing OrElse ret.Count = 0 Then
			toReturn = none.ToArray
		Else
			For Each trig In ret
				none.Add(PluginLegacyTypeUtil.ToModernType(trig))
			Next
			toReturn = none.ToArray
		End If
		Return toReturn
	End Function

	''' <summary>
	''' Registers for generic event notification.
	''' </summary>
	''' <param name="GenericType">The type of event to be registered.</param>
	''' <param name="pluginId">The plugin ID.</param>
	''' <seealso cref='Scheduler.hsapplication.UnRegisterGenericEventCB(System.String,System.String)'></seealso>
	''' <seealso cref='Scheduler.hsapplication.RaiseGenericEventCB(System.String,System.Object[],System.String)'></seealso>
	Sub RegisterGenericEventCB(GenericType As String, pluginId As String) Implements IHsController.RegisterGenericEventCB, _hsapplication.RegisterGenericEventCB
		' The third argument is always an empty string here. Unregister and raise pass the
		' same, so all three calls stay aligned.
		gHSPI.RegisterGenericEventCB(GenericType, pluginId, "")
	End Sub

	''' <summary>
	''' Unregisters an event.
	''' </summary>
	''' <param name="GenericType">The type of event being registered.</param>
	''' <param name="pluginId">The plugin ID.</param>
	''' <seealso cref='Scheduler.hsapplication.RegisterGenericEventCB(System.String,System.String)'></seealso>
	''' <seealso cref='Scheduler.hsapplication.RaiseGenericEventCB(System.String,System.Object[],System.String)'></seealso>
	Sub UnRegisterGenericEventCB(GenericType As String, pluginId As String) Implements IHsController.UnRegisterGenericEventCB, _hsapplication.UnRegisterGenericEventCB
		' This mirrors RegisterGenericEventCB, with the same empty third argument. The type
		' and plugin ID must match the ones used when registering.
		gHSPI.UnRegisterGenericEventCB(GenericType, pluginId, "")
	End Sub

	''' <summary>
	''' Raises a generic event.
	''' </summary>
	''' <param name="GenericType">The type of event being raised.</param>
	''' <param name="Parms">The parameters of the event.</param>
	''' <param name="pluginId">The plugin ID.</param>
	''' <seealso cref='Scheduler.hsapplication.UnRegisterGenericEventCB(System.String,System.String)'></seealso>
	''' <seealso cref='Scheduler.hsapplication.RegisterGenericEventCB(System.String,System.String)'></seealso>
	''' <example>
	''' <para>Sample using the RaiseGenericEventCB method:</para> 
	''' <code>Call hs.RaiseGenericEventCB(MYTYPE, params, "mypluginid")</code>
	''' </example>
	Sub RaiseGenericEventCB(GenericType As String, Parms() As Object, pluginId As String) Implements IHsController.RaiseGenericEventCB, _hsapplication.RaiseGenericEventCB
		' Parms is passed through as given, with the same empty trailing argument used for
		' registration.
		gHSPI.RaiseGenericEventCB(GenericType, Parms, pluginId, "")
	End Sub

	Sub RegisterEventCB(evType As HomeSeer.PluginSdk.Constants.HSEvent, pluginId As String) Implements IHsController.RegisterEventCB, _hsapplication.RegisterEventCB
		' This registers by plugin ID, unlike the generic calls above, which take an extra
		' string argument.
		gHSPI.RegisterEventCBByID(evType, pluginId)
	End Sub

	''' <summary>
	''' Writes a message to the log.
	''' </summary>
	''' <param name="logType">The type of the log entry.</param>
	''' <param name="message">The message to write.</param>
	''' <param name="pluginName">The name of the plugin writing the entry.</param>
	''' <param name="color">The color of the entry.</param>
	Public Sub WriteLog(logType As ELogType, message As String, pluginName As String, Optional color As String = "") Implements IHsController.WriteLog, _hsapplication.WriteLog
		' The log type is passed as its enum name, so ELogType.Error arrives as the text
		' "Error". An omitted color stays an empty string.
		WriteLogDetail(logType.ToString(), message, color, 0, pluginName, 0)
	End Sub

#End Region

#End Region

#Region " SPEECH "

	''' <summary>
	''' Speaks the passed text on the designated speech device.
	''' </summary>
	''' <param name="speechDevice">The speech device.</param>
	''' <param name="spokenText">The text to be spoken.</param>
	''' <param name="wait">Wait for speaking to complete before returning.</param>
	''' <param name="host">The host where the text will be spoken.</param>
	Public Sub IHsController_Speak(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "") Implements IHsController.Speak, _hsapplication.IHsController_Speak
		' This is a thin wrapper. Host defaults to an empty string when the caller leaves it
		' out.
		SpeakEx(speechDevice, spokenText, wait, host)
	End Sub

	''' <summary>
	''' Speaks the passed text through the registered speak proxy.
	''' </summary>
	''' <param name="speechDevice">The speech device.</param>
	''' <param name="spokenText">The text to be spoken.</param>
	''' <param name="wait">Wait for speaking to complete before returning.</param>
	''' <param name="host">The host where the text will be spoken.</param>
	Public Sub IHsController_SpeakProxy(speechDevice As Integer, spokenText As String, wait As Boolean, Optional host As String = "") Implements IHsController.SpeakProxy, _hsapplication.IHsController_SpeakProxy
		' This goes through the speak proxy path, not SpeakEx, so it is routed differently
		' from IHsController_Speak.
		SpeakProxy(speechDevice, spokenText, wait, host)
	End Sub

	''' <summary>
	''' Creates an MP3 file using the passed text and the designated TTS voice.
	''' </summary>
	''' <param name="text">The text to be spoken.</param>
	''' <param name="voice">The TTS voice to be used when speaking.</param>
	''' <param name="fileName">The file path to store the MP3 file.</param>
	''' <returns>True on success, false otherwise.</returns>
	''' <seealso cref='Scheduler.hsapplication.Speak(System.String,System.Boolean)'></seealso>
   ''' <seealso cref='Scheduler.hsapplication.SpeakProxy(System.String,System.Boolean)'></seealso>
	''' <example>
	''' <para>Sample creating MP3 from text and then playing it on multiple devices;</para> 
	''' <code>Call hs.SpeakToFile(myText, UID, myFullFilePath)
	''' Call hs.PlayWavFile(myFullPathFile)</code>
	''' </example>
	Public Function SpeakToFileV2(Text As String, Voice As String, FileName As String) As Boolean Implements IHsController.SpeakToFile, _hsapplication.SpeakToFileV2
		' Only a non-Nothing path is normalized. Nothing is handed to SpeakToFilelocal as is,
		' since passing it to FixPath is avoided.
		If FileName IsNot Nothing Then
			FileName = FixPath(FileName)
		End If
		Return SpeakToFilelocal(Text, Voice, FileName)
	End Function

	''' <summary>
	''' Checks the status of the designated HomeSeer audio device for speech.
	''' </summary>
	''' <param name="host">The IP address or name of the computer running the SMS service.</param>
	''' <returns>True if the service is busy, false otherwise.</returns>
	''' <remarks>If running the speech service on the local host, set the host parameter to a null string ("") to improve performance.</remarks>
	''' <seealso cref='Scheduler.hsapplication.IsMediaPlaying(System.String)'></seealso>
	Private Function HsController_IsSpeakerBusy(host As String) As Boolean Implements IHsController.IsSpeakerBusy
		' This is private, so it can only be reached through IHsController. It forwards to the
		' class's own IsSpeakerBusy.
		Return IsSpeakerBusy(host)
	End Function

	''' <summary>
	''' Gets the list of speaker instances.
	''' </summary>
	''' <returns>The list of speaker instances.</returns>
	Public Function GetSpeakerInstanceList() As String Implements IHsController.GetSpeakerInstanceList, _hsapplication.GetSpeakerInstanceList
		' The list comes back as a single string, in whatever format GetInstanceList builds.
		Return GetInstanceList()
	End Function

	''' <summary>
	''' Registers a plugin as speak proxy.
	''' </summary>
	''' <param name="pluginId">The plugin ID.</param>
	Public Sub RegisterProxySpeakPlug(pluginId As String) Implements IHsController.RegisterProxySpeakPlug, _hsapplication.RegisterProxySpeakPlug
		' The empty second argument matches the one passed in UnRegisterProxySpeakPlug.
		gHSPI.RegisterProxySpeakPlug(pluginId, "")
	End Sub

	''' <summary>
	''' Unregisters a plugin as speak proxy.
	''' </summary>
	''' <param name="pluginId">The plugin ID.</param>
	Public Sub UnRegisterProxySpeakPlug(pluginId As String) Implements IHsController.UnRegisterProxySpeakPlug, _hsapplication.UnRegisterProxySpeakPlug
		gHSPI.UnRegisterProxySpeakPlug(pluginId, "")
	End Sub

#End Region

#Region " OPTIONS/CONFIGURATION "

	''' <summary>
	''' Gets the path of the application.
	''' </summary>
	''' <returns>The path of the application.</returns>
	Private Function HsController_GetAppPath() As String Implements IHsController.GetAppPath
		' The executable path is passed through FixPath before it is returned, so callers get
		' the same path form used elsewhere in this class.
		Return FixPath(gExePath)
	End Function

	''' <summary>
	''' Determines whether location1 and location2 are related to floors. If true, then location1 represents floor. Otherwise it represents room.
	''' </summary>
	''' <returns>True if location 1 represents floor, False if it represents room.</returns>
	Public Function IsLocation1First() As Boolean Implements IHsController.IsLocation1First, _hsapplication.IsLocation1First
		' This flag decides which label counts as "first" in GetFirstLocationName,
		' GetSecondLocationName and the two list functions below.
		Return bLocationFirst
	End Function

	''' <summary>
	''' Retrieves the name of location1.
	''' </summary>
	''' <returns>The name of location1.</returns>
	''' <seealso cref='Scheduler.hsapplication.GetLocation2Name'></seealso>
	Public Function GetLocation1Name() As String Implements IHsController.GetLocation1Name, _hsapplication.GetLocation1Name
		Return gLocLabel
	End Function

	''' <summary>
	''' Retrieves the name of location2.
	''' </summary>
	''' <returns>The name of location2.</returns>
	''' <seealso cref='Scheduler.hsapplication.GetLocation1Name'></seealso>
	Public Function GetLocation2Name() As String Implements IHsController.GetLocation2Name, _hsapplication.GetLocation2Name
		Return gLocLabel2
	End Function

	''' <summary>
	''' When bLocationFirst is True, location1 (gLocLabel) is first. Otherwise location2
	''' (gLocLabel2) is first.
	''' </summary>
	Public Function GetFirstLocationName() As String Implements IHsController.GetFirstLocationName, _hsapplication.GetFirstLocationName
		If bLocationFirst Then
			Return gLocLabel
		Else
			Return gLocLabel2
		End If
	End Function

	''' <summary>
	''' This is always the opposite label to the one GetFirstLocationName returns.
	''' </summary>
	Public Function GetSecondLocationName() As String Implements IHsController.GetSecondLocationName, _hsapplication.GetSecondLocationName
		If bLocationFirst Then
			Return gLocLabel2
		Else
			Return gLocLabel
		End If
	End Function

	''' <summary>
	''' SetLocationsList fills sl1 and sl2 here. The sl3 list it also fills is not used by this
	''' function.
	''' </summary>
	Public Function GetFirstLocationList() As List(Of String) Implements IHsController.GetFirstLocationList, _hsapplication.GetFirstLocationList
		Dim sl1 As New SortedList
		Dim sl2 As New SortedList
		Dim sl3 As New SortedList
		' All three lists are rebuilt on every call. Nothing is cached between calls.
		SetLocationsList(sl1, sl2, sl3, "Any", False)
		If bLocationFirst Then
			' GetValueList returns values in SortedList key order, so the returned names
			' follow that order and not insertion order.
			Return New List(Of String)(sl1.GetValueList().Cast(Of String))
		Else
			Return New List(Of String)(sl2.GetValueList().Cast(Of String))
		End If
	End Function

	''' <summary>
	''' This mirrors GetFirstLocationList with sl1 and sl2 swapped, so the two functions always
	''' return opposite lists.
	''' </summary>
	Public Function GetSecondLocationList() As List(Of String) Implements IHsController.GetSecondLocationList, _hsapplication.GetSecondLocationList
		Dim sl1 As New SortedList
		Dim sl2 As New SortedList
		Dim sl3 As New SortedList
		SetLocationsList(sl1, sl2, sl3, "Any", False)
		If bLocationFirst Then
			Return New List(Of String)(sl2.GetValueList().Cast(Of String))
		Else
			Return New List(Of String)(sl1.GetValueList().Cast(Of String))
		End If
	End Function


#End Region


#Region " PlugIn Functions "

	''' <summary>
	''' Gets the version of an installed plugin
	''' </summary>
	''' <param name="plugId">The ID of the plugin</param>
	''' <returns>The version of the plugin</returns>
	Function GetPluginVersionById(plugId As String) As String Implements IHsController.GetPluginVersionById, _hsapplication.GetPluginVersionById

		' Empty and whitespace-only IDs are rejected too, and they raise ArgumentNullException
		' rather than ArgumentException.
		If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException(NameOf(plugId))

		' An unknown ID is reported as KeyNotFoundException, not as a Nothing result.
		Dim plugin = gHSPI.GetCLSPlugin(plugId)
		If plugin Is Nothing Then
			Throw New KeyNotFoundException($"A plugin with the ID {plugId} was not found in the list of installed plugins")
		End If

		Return plugin.PlugVersion
	End Function

	''' <summary>
	''' Gets the version of an installed plugin
	''' </summary>
	''' <param name="plugName">The name of the plugin</param>
	''' <remarks>If more than one plugin have the same name, this function may return an incorrect value.</remarks>
	Function GetPluginVersionByName(plugName As String) As String Implements IHsController.GetPluginVersionByName, _hsapplication.GetPluginVersionByName

		' Empty and whitespace-only names are rejected with ArgumentNullException.
		If String.IsNullOrWhiteSpace(plugName) Then Throw New ArgumentNullException(NameOf(plugName))

		' A name that matches no plugin raises KeyNotFoundException.
		Dim plugin = gHSPI.GetCLSPluginByName(plugName)
		If plugin Is Nothing Then
			Throw New KeyNotFoundException($"A plugin with the name {plugName} was not found in the list of installed plugins")
		End If

		Return plugin.PlugVersion
	End Function

	''' <summary>
	''' Calls a function that is implemented by a plugin and marked as callable.
	''' </summary>
	''' <param name="plugId">The unique ID the was defined in the constructor of the plugin</param>
	''' <param name="procName">The name of the function (method) defined in the plugin</param>
	''' <param name="params">Parameters that will be passed to the function</param>
	''' <returns>The results of the function in the plugin</returns>
	Public Function IHsController_PluginFunction(plugId As String, procName As String, params() As Object) As Object Implements IHsController.PluginFunction, _hsapplication.IHsController_PluginFunction

		' Both the ID and the procedure name must be non-blank, or the call throws before any
		' lookup is made.
		If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException(NameOf(plugId))
		If String.IsNullOrWhiteSpace(procName) Then Throw New ArgumentNullException(NameOf(procName))

		Dim toReturn

		Try

			Dim holder = gHSPI.GetPluginHolderByID(plugId)
			' This KeyNotFoundException is raised inside the Try. The Catch below therefore
			' wraps it, and callers see an AggregateException with it as the inner exception.
			If holder Is Nothing Then
				Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
			End If
			' params is passed through unchanged to the plugin's own PluginFunction.
			toReturn = holder?.PluginFunction(procName, params)

		Catch ex As Exception
			' The error is logged under the plugin ID before it is rethrown, so it reaches the
			' log even if the caller swallows the exception.
			WriteMon(ELogType.Error, plugId, $"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}")
			' Every failure, including a missing plugin, is rethrown as AggregateException
			' with the original kept as InnerException.
			Throw New AggregateException($"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}", ex)
		End Try

		Return toReturn

	End Function

	''' <summary>
	''' Calls a function (or procedure) implemented by a plugin, marked as callable, and identified by plugin name and instance 
	''' </summary>
	''' <param name="plugName">The plugin name</param>
	''' <param name="plugInstance">The plugin instance (empty string if not defined)</param>
	''' <param name="procName">The name of the function (method) defined in the plugin</param>
	''' <param name="params">The parameters that will be passed to the function</param>
	''' <returns>The results from the plugin function</returns>
	''' <remarks>Replaces hs.PluginFunction</remarks>
	''' <exception cref="ArgumentNullException"></exception>
	Public Function LegacyPluginFunction(plugName As String, plugInstance As String, procName As String, params() As Object) As Object Implements IHsController.LegacyPluginFunction, _hsapplication.LegacyPluginFunction

		' Blank name or procedure throws ArgumentNullException directly. Only failures after
		' these checks are wrapped.
		If String.IsNullOrWhiteSpace(plugName) Then Throw New ArgumentNullException(NameOf(plugName))
		If String.IsNullOrWhiteSpace(procName) Then Throw New ArgumentNullException(NameOf(procName))

		Dim toReturn

		Try
			' The lookup by name and instance is done by the class's own four-argument
			' PluginFunction. This wrapper only adds logging and wrapping.
			toReturn = Me.PluginFunction(plugName, plugInstance, procName, params)
		Catch ex As Exception
			' The error is logged under the plugin name, since no ID is known here.
			WriteMon(ELogType.Error, plugName, $"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}")
			Throw New AggregateException($"Error while executing PluginFunction {procName} with {If(params?.Length, 0)} parameters - {ex.Message}", ex)
		End Try

		Return toReturn

	End Function

	''' <summary>
	''' Gets a property from a plugin, identified by plugin name and instance
	''' </summary>
	''' <param name="plugName">The plugin name</param>
	''' <param name="plugInstance">The plugin instance (empty string if not defined)</param>
	''' <param name="propName">The name of the property to retrieve</param>
	''' <returns>The value of the requested property</returns>
	''' <remarks>Replaces hs.PluginPropertyGet</remarks>
	Public Function LegacyPluginPropertyGet(plugName As String, plugInstance As String, propName As String) As Object Implements IHsController.LegacyPluginPropertyGet, _hsapplication.LegacyPluginPropertyGet
		' No argument checks are made here. Any failure, bad input included, surfaces as
		' AggregateException.
		Try
			' Nothing is passed as the parameter list, so this reads a property that takes no
			' arguments.
			Return Me.PluginPropertyGet(plugName, plugInstance, propName, Nothing)
		Catch ex As Exception
			WriteMon(ELogType.Error, plugName, $"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}")
			Throw New AggregateException($"LegacyPluginPropertyGet: Error while getting property with the name {propName} from the plugin with name {plugName} : {ex.Message}", ex)
		End Try
	End Function

	''' <summary>
	''' Gets a property from a plugin that has been identified by its unique ID
	''' </summary>
	''' <param name="plugId">The ID of the plugin</param>
	''' <param name="propName">The name of the property to get</param>
	''' <returns>The value of the requested property</returns>
	Public Function PluginPropertyGet(plugId As String, propName As String) As Object Implements IHsController.PluginPropertyGet, _hsapplication.PluginPropertyGet

		' Blank ID or property name throws ArgumentNullException before the Try, so it is not
		' wrapped.
		If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException(NameOf(plugId))
		If String.IsNullOrWhiteSpace(propName) Then Throw New ArgumentNullException(NameOf(propName))

		Dim toReturn

		Try

			Dim holder = gHSPI.GetPluginHolderByID(plugId)
			If holder Is Nothing Then
				' A missing plugin is caught below and surfaces as AggregateException with
				' KeyNotFoundException inside.
				Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
			End If
			' Nothing is passed as the property arguments, the same as in
			' LegacyPluginPropertyGet.
			toReturn = holder?.PluginPropertyGet(propName, Nothing)

		Catch ex As Exception
			WriteMon(ELogType.Error, plugId, $"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
			Throw New AggregateException($"PluginPropertyGet: Error while getting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
		End Try

		Return toReturn

	End Function

	''' <summary>
	''' Sets a property for a plugin.  The plugin is identified by its unique ID.
	''' </summary>
	''' <param name="plugId">The ID of the plugin</param>
	''' <param name="propName">The name of the property</param>
	''' <param name="propValue">The value to set</param>
	Sub PluginPropertySet(plugId As String, propName As String, propValue As Object) Implements IHsController.PluginPropertySet, _hsapplication.PluginPropertySet

		' Blank ID or property name throws ArgumentNullException unwrapped. All later failures
		' become AggregateException.
		If String.IsNullOrWhiteSpace(plugId) Then Throw New ArgumentNullException(NameOf(plugId))
		If String.IsNullOrWhiteSpace(propName) Then Throw New ArgumentNullException(NameOf(propName))

		Try

			Dim holder = gHSPI.GetPluginHolderByID(plugId)
			If holder Is Nothing Then
				' Nothing has been set yet when this throws, so a missing plugin leaves no
				' partial change.
				Throw New KeyNotFoundException($"A plugin with the ID of {plugId} is not present on this HomeSeer system.")
			End If
			holder?.PluginPropertySet(propName, propValue)

		Catch ex As Exception
			' The failure is logged under the plugin ID and then rethrown wrapped, as in
			' PluginPropertyGet.
			WriteMon(ELogType.Error, plugId, $"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}")
			Throw New AggregateException($"PluginPropertySet: Error while setting property with the name {propName} from the plugin with ID {plugId} : {ex.Message}", ex)
		End Try

	End Sub

#End Region


#Region " SYSTEM Functions "


#Region " SYSTEM: Processes Launching "

	''' <summary>
	''' Permits the replacement of variables for the value that should be displayed in a string.
	''' </summary>
	''' <param name="strIn">The string to be reviewed for variables.</param>
	''' <returns>A string with variables replaced with the value that should be displayed.</returns>
	''' <example>
	''' <para>Sample replacing text with the value/status of a device:</para> 
	''' <code>Call hs.ReplaceVariables("This is test")</code>
	''' </example>
	Public Function IHsController_ReplaceVariables(strIn As String) As String Implements IHsController.ReplaceVariables, _hsapplication.IHsController_ReplaceVariables
		' The result is whatever ReplaceVariables returns for the whole input string.
		Return ReplaceVariables(strIn)
	End Function


#End Region

#Region " SYSTEM: Images "

	''' <summary>
	''' Saves an image file in the local image folder.
	''' </summary>
	''' <param name="imageBytes">The bytes of the image.</param>
	''' <param name="destinationFile">The image file name relative to the local image folder.</param>
	''' <param name="overwriteExistingFile">Whether an existing file is overwritten.</param>
	''' <returns>True if successful, False otherwise.</returns>
	Public Function SaveImageFile(imageBytes() As Byte, destinationFile As String, overwriteExistingFile As Boolean) As Boolean Implements IHsController.SaveImageFile, _hsapplication.SaveImageFile
		' destinationFile is relative to the local image folder. The overwrite decision is
		' left to WriteHTMLImageFile.
		Return WriteHTMLImageFile(imageBytes, destinationFile, overwriteExistingFile)
	End Function

	''' <summary>
	''' Deletes the specified image file if it exists in the local image folder.
	''' </summary>
	''' <param name="targetFile">The image file name relative to the local image folder.</param>
	''' <returns>True if the file did not exist in the local image folder or if successful in deleting the file, False if unable to delete the file.</returns>
	''' <remarks>Image files may be added with <see cref="WriteHTMLImageFile"/>.</remarks>
	Public Function IHsController_DeleteImageFile(targetFile As String) As Boolean Implements IHsController.DeleteImageFile, _hsapplication.IHsController_DeleteImageFile
		' By the documented contract, a file that is already absent counts as success (True).
		Return DeleteImageFile(targetFile)
	End Function

#End Region


#Region " IPGet Function "

	''' <summary>
	''' Returns the computer's IP address.
	''' </summary>
	''' <returns>The computer's IP address.</returns>
	''' <example>
	''' <para>Sample getting the computer's ip address:</para> 
	''' <code>Call hs.GetIPAddress()</code>
	''' </example>
	Function HsController_GetIpAddress() As String Implements IHsController.GetIpAddress, _hsapplication.HsController_GetIpAddress
		' This forwards to GetIPAddress. No host or adapter is chosen here.
		Return GetIPAddress()
	End Function

#End Region

#Region " Media "

	''' <summary>
	''' Plays a wav file on the designated machine on the designated audio device.
	''' </summary>
	''' <param name="FileName">The path to the wav or mp3 file.</param>
	''' <param name="Host">The machine name or IP address of the computer where the audio will be played.</param>
	''' <param name="Wait">Wait for playing to complete before returning the function.</param>
	''' <example>
	''' <para>Sample playing a wave file:</para> 
	''' <code>Call hs.PlayWavFile("c:\test.wav", "server")</code>
	''' </example>
	Private Sub HsController_PlayWavFile(FileName As String, Host As String, Wait As Boolean) Implements IHsController.PlayWavFile
		' This is private, so it can only be reached through IHsController.PlayWavFile.
		PlayWavFile(FileName, Host, Wait)
	End Sub

	''' <summary>
	''' Sets the master volume level of the audio card on the specified machine.
	''' </summary>
	''' <param name="level">The level of volume to set.  Range from 0(lowest) to 100(highest).</param>
	''' <param name="Host">The machine name or IP address of the computer to set the master volume for.</param>
	Private Sub HsController_SetVolume(level As Integer, Host As String) Implements IHsController.SetVolume
		' level is documented as 0 to 100. No clamping is done in this wrapper.
		SetVolume(level, Host)
	End Sub

	''' <summary>
	''' Checks the status of the designated HomeSeer audio device for media playback.
	''' </summary>
	''' <param name="host">The IP address or name of the computer running the SMS service.</param>
	''' <returns>True if the service is available and is actively playing a wav or mp3 file, false otherwise.</returns>
	''' <remarks>If running the speech service on the local host, set the host parameter to a null string ("") to improve performance.</remarks>
	''' <seealso cref='Scheduler.hsapplication.IsSpeakerBusy(System.String)'></seealso>
	Public Function IsMediaPlaying(host As String) As Boolean Implements IHsController.IsMediaPlaying, _hsapplication.IsMediaPlaying
		' This reports media playback only. Speech status comes from IsSpeakerBusy.
		Return MEDIAIsPlaying(host)
	End Function

	''' <summary>
	''' Gets the master volume level of the audio card.
	''' </summary>
	''' <param name="Host">The machine name or IP address of the computer to get the master volume for.</param>
	''' <returns>The level of volume (Range from 0(lowest) to 100(highest)).</returns>
	Private Function HsController_GetVolume(Host As String) As Integer Implements IHsController.GetVolume
		' The returned level is on the same 0 to 100 scale SetVolume takes.
		Return GetVolume(Host)
	End Function


#End Region

#Region " SYSTEM: Shutdown Function "

	''' <summary>
	''' Shuts down the HomeSeer program.
	''' </summary>
	Private Sub HsController_ShutDown() Implements IHsController.ShutDown
		' This stops the HomeSeer program itself. It does not shut down Windows;
		' WindowsShutdownSystem does that.
		ShutDown()
	End Sub

#End Region

#Region " SYSTEM: Restart "

	''' <summary>
	''' Shuts down and then restarts HomeSeer.
	''' </summary>
	''' <example>
	''' <para>Sample shutting down and then restarting HomeSeer:</para> 
	''' <code>Call hs.RestartSystem()</code>
	''' </example>
	Private Sub HsController_RestartSystem() Implements IHsController.RestartSystem
		' This restarts HomeSeer only. WindowsRebootSystem restarts the computer.
		RestartSystem()
	End Sub

#End Region

#Region " SYSTEM: Shutdown Operating System "

	''' <summary>
	''' Shuts down Windows.
	''' </summary>
	Private Sub HsController_WindowsShutdownSystem() Implements IHsController.WindowsShutdownSystem
		' This shuts down the whole operating system, not just HomeSeer.
		WindowsShutdownSystem()
	End Sub

#End Region

#Region " SYSTEM: Restart Operating System "

	''' <summary>
	''' Restarts Windows. 
	''' </summary>
	Private Sub HsController_WindowsRebootSystem() Implements IHsController.WindowsRebootSystem
		' This restarts the whole operating system.
		WindowsRebootSystem()
	End Sub

#End Region

#Region " SYSTEM: Logoff Operating System "

	''' <summary>
	''' Logs off the current Windows user.
	''' </summary>
	Private Sub HsController_WindowsLogoffSystem() Implements IHsController.WindowsLogoffSystem
		' This logs off the current Windows user rather than shutting down.
		WindowsLogoffSystem()
	End Sub

#End Region

#End Region

#Region " SCRIPTING "

	''' <summary>
	''' Runs the designated script of code.
	''' </summary>
	''' <param name="scr">The script name to be run.</param>
	''' <param name="Wait">Wait for the script to finish before returning program focus to HomeSeer.</param>
	''' <param name="SingleInstance">If true, will prevent multiple instances of the same script from running simultaneously.</param>
	''' <returns>An object, if the script sets a return value.</returns>
	''' <example>
	''' <para>Sample running a script:</para> 
	''' <code>Call hs.runscript("test.vb")</code>
	''' </example>
	Private Function HsController_RunScript(scr As String, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHsController.RunScript
		' The return value is Nothing unless the script sets one.
		Return RunScript(scr, Wait, SingleInstance)
	End Function

	''' <summary>
	''' Runs the designated function in the designated script of code.
	''' </summary>
	''' <param name="scr">The script name to be run.</param>
	''' <param name="func">The function to run in the specified script.</param>
	''' <param name="param">The parameters to pass to the script.</param>
	''' <param name="Wait">Whether to wait for the script to finish before returning program focus to HomeSeer.</param>
	''' <param name="SingleInstance">Whether to prevent multiple instances of the same script.</param>
	''' <returns>An object, if the script sets a return value.</returns>
	''' <example>
	''' <para>Sample running a function in a script:</para> 
	''' <code>Call hs.runscriptfunc ("test.vb", "testfunction", "parameter", True, True)</code>
	''' </example>
	Private Function HsController_RunScriptFunc(scr As String, func As String, param As Object, Wait As Boolean, SingleInstance As Boolean) As Object Implements IHsController.RunScriptFunc
		' param is passed as a single object, so several values must be packed by the caller.
		Return RunScriptFunc(scr, func, param, Wait, SingleInstance)
	End Function

	''' <summary>
	''' Determines if a script is already running.
	''' </summary>
	''' <param name="scr">The name of the script to be checked.</param>
	''' <returns>True if the script is running.</returns>
	''' <example>
	''' <para>Sample checking if a script is running:</para> 
	''' <code>Call hs.IsScriptRunning("test.vb")</code>
	''' </example>
	Private Function HsController_IsScriptRunning(scr As String) As Boolean Implements IHsController.IsScriptRunning
		' scr must be given in the same form used to start the script for the check to match.
		Return IsScriptRunning(scr)
	End Function

#End Region

#Region " CATEGORIES "

	''' <summary>
	''' Checks to see if the category name exists.  If the category name does not exist the function will 
	''' create a new category with the specified name and image.  The function will the return the category
	''' ID of the new category or the ID of the existing category.
	''' </summary>
	''' <param name="name">The Category name to be checked.</param>
	''' <param name="image">The name of the image to be used with the category.</param>
	''' <returns>The Category ID, or an empty string if no categories are loaded.</returns>
	''' <remarks>The image property will only be used if the category name does not exist.</remarks>
	Public Function CreateCategory(name As String, image As String) As String Implements IHsController.CreateCategory, _hsapplication.CreateCategory
		' When categories are not loaded, this returns an empty string instead of throwing, so
		' callers must treat "" as "no ID".
		If gCategories IsNot Nothing Then
			' An existing name returns its current ID, and the image argument is then ignored.
			Return gCategories.AddCategoryByName(name, image)
		Else
			Return ""
		End If
	End Function

	Public Function GetAllCategories() As Dictionary(Of String, String) Implements IHsController.GetAllCategories, _hsapplication.GetAllCategories
		' When categories are not loaded, an empty dictionary is returned. Otherwise the
		' dictionary is exactly what gCategories.GetAllCategoriesByID returns.
		If gCategories Is Nothing Then Return New Dictionary(Of String, String)
		Return gCategories.GetAllCategoriesByID
	End Function

#End Region

#End Region


End Class

' Shared helpers for the scheduler: Win32 API declarations, a process-wide store of named
' variables, time formatting, binary serialization and trigger-type labels, plus module-level
' state fields. The variable store is a SortedList wrapped as synchronized, created lazily by
' CreateVar_Real; a name must be created before SaveVar_Real can set it, and GetVar_Real and
' DeleteVar_Real use the same trimmed, lower-cased key. The serialization helpers turn an object
' into bytes or an uppercase hex string and back, and accept a result only if it has exactly the
' runtime type of a prototype object the caller passes in. Most failures are written to the
' WriteMon log and reported as a False, Nothing or message-string result rather than thrown.
#Region "Imports"
Imports System.CodeDom.Compiler
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Web
Imports HomeSeerAPI
Imports Microsoft.VisualBasic.Strings
Imports HSCF.Utils

#End Region

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Module Global_Utils

#Region "Constants"

	''' <summary>
	''' Win32 index for a window's procedure slot, meant as the nIndex argument of SetWindowLong.
	''' </summary>
	Public Const GWL_WNDPROC As Integer = (-4)

#End Region

#Region "External Functions"

	' This is used to get the path where windows is installed

	Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (
	  ByVal lpBuffer As String,
	  ByVal nSize As Integer) As Integer

	' this is used to get the path to the windows system directories
	Public Declare Function GetSystemDirectory Lib "kernel32" _
		Alias "GetSystemDirectoryA" (ByVal lpBuffer As String,
			ByVal nSize As Integer) As Integer

	''' <summary>
	''' Writes the host name into the caller's String, which must already hold at least namelen
	''' characters; Winsock returns zero on success.
	''' </summary>
	Private Declare Function gethostname Lib "wsock32.dll" (ByVal HostName As String, ByVal namelen As Short) As Short

	''' <summary>
	''' ANSI variant; Win32 reports success with a return value above 32 and failure with 32 or
	''' less.
	''' </summary>
	Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer,
		ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String,
		ByVal nShowCmd As Integer) As Integer

	Private Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String,
		ByVal lpDirectory As String, ByVal lpResult As String) As Integer

	Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Short

	''' <summary>
	''' Fills the structure passed ByRef, so the TIME_ZONE_INFORMATION layout must match the Win32
	''' structure field for field.
	''' </summary>
	Declare Function GetTimeZoneInformation Lib "kernel32" Alias "GetTimeZoneInformation" (
	  ByRef lpTimeZoneInformation As Scheduler.Classes.TIME_ZONE_INFORMATION) As Integer

	''' <summary>
	''' Blocks until the download ends and returns zero on success; passing 0 for lpfnCB means no
	''' progress callback is made.
	''' </summary>
	Public Declare Function URLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" (ByVal pCaller As Integer,
	  ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer

	''' <summary>
	''' Together with OpenProcess and TerminateProcess this forms a chain: the window handle gives
	''' the owning process id in lpdwProcessId, OpenProcess turns that id into a process handle, and
	''' TerminateProcess ends the process through the handle.
	''' </summary>
	Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
	Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
	''' <summary>
	''' A zero return means the send failed or timed out after uTimeout milliseconds; the window's
	''' reply comes back through lpdwResult.
	''' </summary>
	Declare Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA" (ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer
	Private Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer

	''' <summary>
	''' Removes one URL from the WinINet cache; a nonzero return means it was removed.
	''' </summary>
	Declare Function DeleteUrlCacheEntry Lib "wininet" Alias "DeleteUrlCacheEntryA" (ByVal lpszUrlName As String) As Integer

	''' <summary>
	''' With GWL_WNDPROC this installs a new window procedure and returns the previous one, which
	''' must be kept for CallWindowProc.
	''' </summary>
	Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (
	  ByVal hwnd As Integer,
	  ByVal nIndex As Integer,
	  ByVal dwNewLong As Integer) As Integer

	''' <summary>
	''' Forwards a message to the previous window procedure saved from SetWindowLong, so messages
	''' not handled locally still reach the original handler.
	''' </summary>
	Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer,
		ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

	''' <summary>
	''' Same entry point as SendMessageByLong; this form passes lParam by reference, so the window
	''' receives a pointer to the caller's Integer.
	''' </summary>
	Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer,
		ByVal msg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Integer

	''' <summary>
	''' Passes lParam by value, for messages whose lParam is a plain number rather than a pointer.
	''' </summary>
	Public Declare Function SendMessageByLong Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer,
		ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

	''' <summary>
	''' The empty body is never run; DllImport binds the call to the user32 export of the same name.
	''' </summary>
	<DllImport("user32.dll")>
	Public Function LockWorkStation() As Boolean
	End Function

	''' <summary>
	''' The caller passes the first element of a 256-byte array ByRef, and the API fills all 256 key
	''' states from that address.
	''' </summary>
	Public Declare Function GetKeyboardState Lib "user32" (ByRef pbKeyState As Byte) As Integer

#End Region

	Public IxteNorProcessID As Integer

#Region "Helper Functions"

	Private assemName As AssemblyName
	Public CommitBusy As Boolean

	Public GenDevRef_LastUsed As Integer

	Dim whth As Thread

	Public DownloadTotalBytes As Integer
	Public DownloadProgressBytes As Integer

	''' <summary>
	''' The Boolean from LockWorkStation is discarded, so a failed lock request goes unreported.
	''' </summary>
	Public Sub WindowsLockTheComputer()
		LockWorkStation()
	End Sub

	''' <summary>
	''' Returns "" on success or a message explaining the failure. The new variable holds Nothing
	''' until SaveVar_Real sets it, and a second create of the same name is refused rather than
	''' overwriting it.
	''' </summary>
	Public Function CreateVar_Real(Name As String) As String

		CreateVar_Real = ""

		If Name Is Nothing Then
			CreateVar_Real = "No Name Provided"
			Exit Function
		ElseIf String.IsNullOrEmpty(Name.Trim) Then
			CreateVar_Real = "Empty Name Provided"
			Exit Function
		End If

		' Only creation collapses triple underscores; Get, Save and Delete look up the name as
		' given, trimmed and lower-cased, so a name containing "___" is stored under a key those
		' calls will not find.
		If Name.Contains("___") Then Name = Replace(Name, "___", "_")

		' Double-checked initialization: the second test inside GlobalVarsInitLock keeps two
		' threads that both saw Nothing from each creating a separate list.
		If GlobalSysVariables Is Nothing Then
			SyncLock GlobalVarsInitLock
				If GlobalSysVariables Is Nothing Then
					GlobalSysVariables_Sync = New SortedList
					GlobalSysVariables = SortedList.Synchronized(GlobalSysVariables_Sync)
				End If
			End SyncLock
		End If

		' The ContainsKey test runs outside SyncRoot, so two threads can both pass it; the loser's
		' Add then throws on the duplicate key and is reported through the catch below.
		If GlobalSysVariables.Count > 0 Then
			If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
				CreateVar_Real = "Name (" & Name & ") Already In Use."
				Exit Function
			End If
		End If

		Try
			Dim obj As Object = Nothing
			SyncLock GlobalSysVariables.SyncRoot
				' Keys are trimmed and lower-cased, so " Temp" and "temp" refer to the same
				' variable.
				GlobalSysVariables.Add(Name.Trim.ToLower, obj)
			End SyncLock
		Catch ex As System.Exception

			CreateVar_Real = "Exception creating global variable: " & ex.Message
			Exit Function

		End Try

		CreateVar_Real = ""
	End Function

	''' <summary>
	''' Deleting a name that was never defined, or deleting before any variable exists, does nothing
	''' and logs nothing.
	''' </summary>
	Public Sub DeleteVar_Real(Name As String)

		If Name Is Nothing Then
			WriteMon("Error", "A call was made to delete a global variable, but the name provided was NOTHING.", "", 0, "HomeSeer", 0, True)
			Exit Sub
		ElseIf String.IsNullOrEmpty(Name.Trim) Then
			WriteMon("Error", "A call was made to delete a global variable, but the name provided was EMPTY.", "", 0, "HomeSeer", 0, True)
			Exit Sub
		End If

		If GlobalSysVariables Is Nothing Then Exit Sub

		If GlobalSysVariables.Count > 0 Then
			' The existence test and the Remove are separate steps; Remove of a key that has since
			' vanished raises no error on a SortedList.
			If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
				SyncLock GlobalSysVariables.SyncRoot
					Try
						GlobalSysVariables.Remove(Name.Trim.ToLower)
					Catch ex As Exception
						WriteMon("Error",
							"A call was made to delete a global variable (" & Name & ") which generated an exception: " &
							ex.Message, "", 0, "HomeSeer", 0, True)
					End Try
				End SyncLock
			End If
		End If
	End Sub

	''' <summary>
	''' Returns Nothing both for a missing variable and for one whose stored value is Nothing; only
	''' the log warnings tell these cases apart.
	''' </summary>
	Public Function GetVar_Real(Name As String) As Object

		If Name Is Nothing Then
			WriteMon("Error", "A call was made to get a global variable, but the name provided was NOTHING.", "", 0, "HomeSeer", 0, True)
			Return Nothing
		ElseIf String.IsNullOrEmpty(Name.Trim) Then
			WriteMon("Error", "A call was made to get a global variable, but the name provided was EMPTY.", "", 0, "HomeSeer", 0, True)
			Return Nothing
		End If

		If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then
			If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
				Try
					' The synchronized wrapper locks this single read, so no extra SyncLock is
					' taken here.
					Return GlobalSysVariables(Name.Trim.ToLower)
				Catch ex As Exception
					WriteMon("Error",
						"A call was made to retrieve a global variable (" & Name & ") that generated an exception: " &
						ex.Message, "", 0, "HomeSeer", 0, True)
					Return Nothing
				End Try
			Else
				WriteMon("Warning",
					"A call was made to retrieve a global variable (" & Name & ") but that global variable has not been defined.", "", 0, "HomeSeer", 0, True)
				Return Nothing
			End If
		Else
			WriteMon("Warning",
				"A call was made to retrieve a global variable (" & Name & ") but there are none defined in the system.", "", 0, "HomeSeer", 0, True)
			Return Nothing
		End If

	End Function

	''' <summary>
	''' Returns "" on success. Only an existing key is updated, so CreateVar_Real must run first for
	''' that name; unknown names are refused with an error message.
	''' </summary>
	Public Function SaveVar_Real(Name As String, obj As Object) As String

		If Name Is Nothing Then
			WriteMon("Error", "A call was made to save a global variable, but the name provided was NOTHING.", "", 0, "HomeSeer", 0, True)
			Return "A call was made to save a global variable, but the name provided was NOTHING."
		ElseIf String.IsNullOrEmpty(Name.Trim) Then
			WriteMon("Error", "A call was made to save a global variable, but the name provided was EMPTY.", "", 0, "HomeSeer", 0, True)
			Return "A call was made to save a global variable, but the name provided was EMPTY."
		End If

		' A list that was never created and a list with no entries both fall to the "none defined"
		' branch.
		If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then
			If GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
				Try
					GlobalSysVariables(Name.Trim.ToLower) = obj
					Return ""
				Catch ex As Exception
					WriteMon("Error",
						"A call was made to save a global variable (" & Name & ") that generated an exception: " &
						ex.Message, "", 0, "HomeSeer", 0, True)
					Return "Error, A call was made to save a global variable (" & Name &
					  ") that generated an exception: " & ex.Message
				End Try
			Else
				WriteMon("Error",
					"A call was made to save a global variable (" & Name &
					  ") but that global variable has not been defined.", "", 0, "HomeSeer", 0, True)
				Return "Error, A call was made to save a global variable (" & Name &
				  ") but that global variable has not been defined."
			End If
		Else
			WriteMon("Error",
				"A call was made to save a global variable (" & Name &
				  ") but there are none defined in the system.", "", 0, "HomeSeer", 0, True)
			Return "Error, A call was made to save a global variable (" & Name &
				  ") but there are none defined in the system."
		End If

	End Function
	''' <summary>
	''' Seconds elapsed since local midnight, rounded to the nearest whole second; for example,
	''' 01:00:30.4 gives 3630.
	''' </summary>
	Public Function VBTimer() As Int32

		Try
			' Now is read several times here, so a call made exactly at midnight can mix two
			' different days.
			Return Convert.ToInt32(Now.Subtract(New Date(Now.Year, Now.Month, Now.Day)).TotalSeconds)
		Catch ex As Exception
			Return Now.Second
		End Try

	End Function

	''' <summary>
	''' Drops fractional seconds and shows days without padding, so 1 day 2h 3m 4.5s becomes
	''' "1.02:03:04"; a format error returns "".
	''' </summary>
	Public Function FormatTimeSpanNoMS(ByVal TS As TimeSpan) As String

		Try
			Return TS.ToString("d\.hh\:mm\:ss")
		Catch ex As Exception
		End Try

		Return ""

	End Function

	''' <summary>
	''' Builds the text from the largest nonzero unit downward. Once one unit has been written,
	''' every smaller unit is written too, even when it is zero. With Scales the parts are joined by
	''' ", " and labelled with short (y, d, h, m, s) or long (Year, Days ...) names. Without Scales
	''' the output is clock-like, e.g. 2h 5m 9s gives "2:05:09". A zero span gives "" when
	''' IncludeSeconds is False.
	''' </summary>
	Public Function FormatTimeSpan(ByVal TS As TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String

		Dim sDisplay As String = ""
		Dim PreviousValueWasGreaterThanZero As Boolean = False

		If TS.Days > 0 Then
			' A year is counted as 365.25 days, so 400 days gives 1 year.
			Dim years As Integer = Convert.ToInt32(Math.Floor(TS.Days / 365.25))
			Dim days As Integer
			If years > 0 Then
				PreviousValueWasGreaterThanZero = True
				' The remainder is fractional and Convert.ToInt32 rounds it: 400 Mod 365.25 =
				' 34.75, which becomes 35, so 400 days shows as "1y, 35d" with short scales.
				days = Convert.ToInt32(TS.Days Mod 365.25)
				sDisplay = years.ToString

				If Scales Then
					If LongScales Then
						If years = 1 Then
							sDisplay = sDisplay & " Year"
						Else
							sDisplay = sDisplay & " Years"
						End If
					Else
						sDisplay = sDisplay & "y"
					End If
				Else
					sDisplay = sDisplay & "-"
				End If
			Else
				days = TS.Days
			End If
			' Days are written when a year was written, even if the remaining day count is 0, so
			' the parts keep their positions.
			If PreviousValueWasGreaterThanZero Or days > 0 Then
				If Scales Then
					sDisplay = sDisplay & IIf(PreviousValueWasGreaterThanZero, ", ", "") & days.ToString & IIf(LongScales, IIf(days = 1, " Day", " Days"), "d")
					PreviousValueWasGreaterThanZero = True
				Else
					If PreviousValueWasGreaterThanZero Then
						' After a year the day count is padded to two digits, e.g. "1-35." for 400
						' days without scales.
						sDisplay = sDisplay & days.ToString("00") & "."
					Else
						PreviousValueWasGreaterThanZero = True
						sDisplay = sDisplay & days.ToString & "."
					End If
				End If
			End If
		End If

		' Hours are never zero-padded in the clock form, so 1 day and 5 hours gives "1.5:" before
		' the minutes.
		If PreviousValueWasGreaterThanZero Or TS.Hours > 0 Then
			If Scales Then
				sDisplay = sDisplay & IIf(PreviousValueWasGreaterThanZero, ", ", "") & TS.Hours.ToString & IIf(LongScales, IIf(TS.Hours = 1, " Hour", " Hours"), "h")
				PreviousValueWasGreaterThanZero = True
			Else
				' In the clock form the ":" always follows the hours, because minutes are always
				' written once hours have been.
				sDisplay = sDisplay & TS.Hours.ToString & ":"
				PreviousValueWasGreaterThanZero = True
			End If
		End If

		If PreviousValueWasGreaterThanZero Or TS.Minutes > 0 Then
			If Scales Then
				sDisplay = sDisplay & IIf(PreviousValueWasGreaterThanZero, ", ", "") & TS.Minutes.ToString & IIf(LongScales, IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
				PreviousValueWasGreaterThanZero = True
			Else
				If PreviousValueWasGreaterThanZero Then
					' The minutes get a trailing ":" only when seconds will follow, so the result
					' never ends in a dangling colon.
					sDisplay = sDisplay & TS.Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
				Else
					PreviousValueWasGreaterThanZero = True
					sDisplay = sDisplay & TS.Minutes.ToString & IIf(IncludeSeconds, ":", "")
				End If
			End If
		End If

		' Seconds are written whenever requested, even when everything else is zero, so a zero
		' span gives "0" or "0s".
		If IncludeSeconds Then
			If Scales Then
				sDisplay = sDisplay & IIf(PreviousValueWasGreaterThanZero, ", ", "") & TS.Seconds.ToString & IIf(LongScales, IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
				PreviousValueWasGreaterThanZero = True
			Else
				If PreviousValueWasGreaterThanZero Then
					sDisplay = sDisplay & TS.Seconds.ToString("00")
				Else
					sDisplay = sDisplay & TS.Seconds.ToString
				End If
			End If
		End If

		Return sDisplay

	End Function

	''' <summary>
	''' Returns False, leaving bteOut untouched, when ObjIn is Nothing or serialization fails. The
	''' object's type must be marked Serializable for BinaryFormatter to accept it.
	''' </summary>
	Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean

		' for this function to work, any class/structure that you are trying to 
		' serialize/de-serialize must have the following attributes:
		' <Serializable(), StructLayout(LayoutKind.Sequential)> _
		' 
		' that second half is important for simple data types as well as for structures 
		' (has to be specified in the structure declaration, but is recommended for classes as well

		If ObjIn Is Nothing Then Return False

		Dim objMS As New System.IO.MemoryStream
		Dim objFmt As New BinaryFormatter

		Try
			' BinaryFormatter records type information in the stream, which is what lets
			' DeSerializeObject rebuild the object without being told its type.
			objFmt.Serialize(objMS, ObjIn) 'serialize the structure into the memorystream

			ReDim bteOut(objMS.Length - 1)

			bteOut = objMS.ToArray 'put the memorystream back on the original structure

		Catch ex As Exception
			WriteMon("Error", " Serializing object " & ObjIn.ToString & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
			fDEBUG_SERVER("Exception serializing object: " & ex.Message)
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' Same as the byte form, but each byte becomes two uppercase hex digits, so byte 10 becomes
	''' "0A" and the string is twice as long as the byte stream.
	''' </summary>
	Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean

		' for this function to work, any class/structure that you are trying to 
		' serialize/de-serialize must have the following attributes:
		' <Serializable(), StructLayout(LayoutKind.Sequential)> _
		' 
		' that second half is important for simple data types as well as for structures 
		' (has to be specified in the structure declaration, but is recommended for classes as well

		If ObjIn Is Nothing Then Return False

		Dim objMS As New System.IO.MemoryStream
		Dim objFmt As New BinaryFormatter

		Try
			objFmt.Serialize(objMS, ObjIn) 'serialize the structure into the memorystream

			Dim bteOut() As Byte
			ReDim bteOut(objMS.Length - 1)

			bteOut = objMS.ToArray 'put the memorystream back on the original structure

			HexOut = ""
			For k As Integer = 0 To bteOut.Length - 1
				' The string is rebuilt once for each byte, so the cost grows with the square of
				' the serialized size.
				HexOut = HexOut & bteOut(k).ToString("x2").ToUpper
			Next

		Catch ex As Exception
			WriteMon("Error", " Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message, "", 0, "HomeSeer", 0, True)
			fDEBUG_SERVER("Exception serializing (Hex) object: " & ex.Message)
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' ObjOut must be a non-Nothing instance of the expected type; it serves only as a prototype
	''' for that type. On success it is replaced by the deserialized object.
	''' </summary>
	Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean

		' for this function to work, any class/structure that you are trying to 
		' serialize/de-serialize must have the following attributes:
		' <Serializable(), StructLayout(LayoutKind.Sequential)> _
		' 
		' that second half is important for simple data types as well as for structures 
		' (has to be specified in the structure declaration, but is recommended for classes as well

		If bteIn Is Nothing Then Return False
		If bteIn.Length < 1 Then Return False
		' Without a prototype there is no type to check the result against, so the call is
		' refused.
		If ObjOut Is Nothing Then Return False

		Dim objMS As System.IO.MemoryStream
		Dim objFmt As New BinaryFormatter

		Try
			'the type of the object shouldn't have to be known ahead of time,
			'thanks to Reflection and Polymorphism

			Dim objOutTyp As Type = ObjOut.GetType

			' From this point on, any failure leaves the caller's variable as Nothing, because
			' ObjOut is ByRef.
			ObjOut = Nothing

			'put the memory stream into the structure passed into the function
			objMS = New System.IO.MemoryStream(bteIn)

			'pop the memory stream back out into an object variable
			'deserialze the data from the memorystream 
			'back into the object
			Dim objOut2 As Object = objFmt.Deserialize(objMS)

			'did it cast the deserialized object into the original object type
			'successfully?
			If objOut2 Is Nothing Then Return False
			' The match is exact: a derived or different type is rejected with False even though
			' it deserialized without error.
			If objOut2.GetType.Equals(objOutTyp) = False Then Return False

			ObjOut = objOut2

			If ObjOut Is Nothing Then Return False

		Catch ex As InvalidCastException

			Return False

		Catch ex As Exception

			' ObjOut is Nothing after it was cleared above, so in practice the log line usually
			' omits the target type.
			If ObjOut IsNot Nothing Then
				WriteMon("Error",
					"DeSerializing object (byte) to " & ObjOut.GetType.ToString & ": " & ex.Message & " Source=" & ex.Source, "", 0, "HomeSeer", 0, True)
			Else
				WriteMon("Error", "DeSerializing object (byte): " & ex.Message & " Source=" & ex.Source, "", 0, "HomeSeer", 0, True)
			End If
			fDEBUG_SERVER("Exception De-serializing byte array into an object: " & ex.Message)
			Return False

		End Try

		Return True

	End Function

	''' <summary>
	''' Same contract as the byte overload, but the input is the uppercase or lowercase hex text
	''' produced by the hex SerializeObject.
	''' </summary>
	Public Function DeSerializeObject(ByRef HexIn As String, ByRef ObjOut As Object) As Boolean

		' for this function to work, any class/structure that you are trying to 
		' serialize/de-serialize must have the following attributes:
		' <Serializable(), StructLayout(LayoutKind.Sequential)> _
		' 
		' that second half is important for simple data types as well as for structures 
		' (has to be specified in the structure declaration, but is recommended for classes as well

		If HexIn Is Nothing Then Return False
		If String.IsNullOrEmpty(HexIn.Trim) Then Return False
		If ObjOut Is Nothing Then Return False

		Dim objMS As System.IO.MemoryStream
		Dim objFmt As New BinaryFormatter

		Try

			Dim bteIn((HexIn.Length / 2) - 1) As Byte
			For k As Integer = 0 To bteIn.Length - 1
				' Each pair of characters is parsed as one byte; a pair that is not valid hex
				' throws, and the catch below returns False.
				bteIn(k) = Byte.Parse(HexIn.Substring(k * 2, 2), NumberStyles.HexNumber)
			Next

			'the type of the object shouldn't have to be known ahead of time,
			'thanks to Reflection and Polymorphism

			Dim objOutTyp As Type = ObjOut.GetType

			' The hex is decoded before ObjOut is cleared, so a decoding error leaves the
			' prototype in place and the log names its type.
			ObjOut = Nothing

			'put the memory stream into the structure passed into the function
			objMS = New System.IO.MemoryStream(bteIn)

			'pop the memory stream back out into an object variable
			'deserialze the data from the memorystream 
			'back into the object
			Dim objOut2 As Object = objFmt.Deserialize(objMS)

			'did it cast the deserialized object into the original object type
			'successfully?
			If objOut2 Is Nothing Then Return False
			If objOut2.GetType.Equals(objOutTyp) = False Then Return False

			ObjOut = objOut2

			If ObjOut Is Nothing Then Return False

		Catch ex As InvalidCastException

			Return False

		Catch ex As Exception

			If ObjOut IsNot Nothing Then
				WriteMon("Error", " DeSerializing object (HEX) to " & ObjOut.GetType.ToString & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
			Else
				WriteMon("Error", " DeSerializing object (HEX): " & ex.Message, "", 0, "HomeSeer", 0, True)
			End If
			fDEBUG_SERVER("Exception De-serializing hex string into an object: " & ex.Message)
			Return False

		End Try

		Return True

	End Function

	Private loglock As New Object

	Private In_PruneHSLog As Boolean = False
	Friend LastLogPrune As System.DateTime = DateTime.MinValue
	Private In_PruneEnergyLog As Boolean = False
	Friend LastEnergyPrune As System.DateTime = DateTime.MinValue


	Dim ServerDataWriteLock As New Object

	Private SpeakerPickerCount As Integer = 1
	Private dvRefReserved As New ConcurrentDictionary(Of Integer, Integer)
	Private GenRefLock As New Object

	Private SaveUsersLock As New Object

	Private GlobalVarsInitLock As New Object

	''' <summary>
	''' Maps each known trigger type to its display label; any other value gives "".
	''' </summary>
	Public Function trigger_type_name(trigger_type As Scheduler.Classes.TRIGGER_TYPE) As String
		Select Case trigger_type
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_MANUAL
				trigger_type_name = "Manual"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_PHONE
				trigger_type_name = "Phone"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_PLUGIN
				trigger_type_name = "Plug-In"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_POP_MAIL
				trigger_type_name = "Received email"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_RECURRING
				trigger_type_name = "Recurring"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_TIME
				trigger_type_name = "Absolute Time"
			Case Scheduler.Classes.TRIGGER_TYPE.TYPE_VALUE_CHANGE
				trigger_type_name = "Device Value Change"
			Case Else
				trigger_type_name = ""
		End Select
	End Function

	Public whqueue As New ConcurrentQueue(Of Integer)
	''' <summary>
	''' Starts unsignaled; each Set releases exactly one waiting thread and then resets the event
	''' automatically.
	''' </summary>
	Private WebHookSignal As New AutoResetEvent(False)

	Private WebHookErrorMessageDisplayed As New Dictionary(Of String, Boolean)
	Dim wb As Object = Nothing

#End Region

#Region "Releases"

	''' <summary>
	''' All release fields start as "", so code that reads them before they are filled gets an empty
	''' string rather than Nothing.
	''' </summary>
	Public ReleaseNotesURL As String = ""
	Public ReleaseNotesURLBeta As String = ""
	Public UpdateAvailable As String = ""
	Public UpdateAvailableBeta As String = ""
	Public UpdateFile As String = ""
	Public UpdateFileBeta As String = ""
	Public UpdateFileURL As String = ""
	Public UpdateFileURLBeta As String = ""
	Public UpdateFileMD5SUM As String = ""
	Public ServerFileName As String = ""
	Public ServerFileNameBeta As String = ""

#End Region

End Module

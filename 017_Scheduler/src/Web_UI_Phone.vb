' Holds shared state for the phone web interface. InitPhoneWeb fills SSFields with sortable or
' searchable contact fields, keyed by database column name. phoneWebGetUsers flattens UserList
' into one delimited string. phoneWebLog records the latest caller for each line in the plugin INI
' file.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Data.SqlClient
Imports System.data
Imports System

Partial Module Web_UI_Phone
	Public intHeadStyle As Short
	Public SSFields As New Collection
	Public gDisplayOldestVMFirst As Boolean = True
    Public gPhoneEditAfterAdd As Boolean = False
	Public gFirstEmptyMailbox As Boolean = False
	Public sFirstEmptyMailbox As String = ""

	Private Const PluginINI As String = "HSPhone.ini"
	Public strUserName As String
	Public intShowLetters As Short
	Public intUsePPC As Short

	Friend hidePrivOOA As Short = 0
	Friend hideBlocked As Short = 0


	Public Sub InitPhoneWeb()
		Dim i As Short
		Dim strInitList As String = ""
		Dim strSearchFields() As String
		Dim strParts() As String
		Dim c As Classes.clsSortFields

		' Errors are ignored, so a failing step does not stop the remaining steps from running.
		On Error Resume Next

		WriteMon("HSPhone", "HomeSeer Phone Web Interface initializing.", "", 0, "", 0, True)
		Err.Clear()
		intHeadStyle = 0

		' Each entry is a "label|column" pair, and the entries are separated by commas.
		strInitList = "First Name|first,Last Name|last,Company|company_name,Home Phone|home_phone,Home Phone 2|home_phone_2,Work Phone|business_phone,Work Phone 2|business_phone_2,Cell Phone|cell_phone,Cell Phone 2|cell_phone_2,Home Fax|fax_home,Work Fax|fax_work,Group|cid_group_category,Name Match|cid_name,Custom 1|custom1,Custom 2|custom2,Last Time Called|LastCalled,E-Mail|email_address,E-Mail 2|email_address_2,E-Mail 3|email_address_3,Work City|business_city,Home City|home_city,Work State/Province|business_state_province,Home State/Province|home_state_province,Work Postal Code|business_postal_code,Home Postal Code|home_postal_code,Misc 1|misc1,Misc 2|misc2,Misc 3|misc3,Misc 4|misc4,Misc 5|misc5,Misc 6|misc6,CID Announce|cidflags2,CID Blocked|cidflags1,CID Greeting|cidflags8,Hangup|flags2,Voice Dial|flags1"
		strSearchFields = Split(strInitList, ",")

		For i = 0 To UBound(strSearchFields)
			strParts = Split(strSearchFields(i), "|")
			c = New Classes.clsSortFields
			c.FieldLabel = strParts(0)
			c.FieldName = strParts(1)
			' FieldNumber is the entry's position in the list, so First Name gets 0 and Voice Dial
			' gets 35.
			c.FieldNumber = i
			' The key is the column name, so calling this again adds no duplicates and keeps the
			' first entry.
			If SSFields.Contains(strParts(1)) = False Then
				SSFields.Add(c, strParts(1))
			End If
		Next

	End Sub

	Public Function phoneWebGetUsers() As String
		'extracts each user with its rights from the user list
		Dim sUsers As String = ""
		Dim u As Users
		Dim de As DictionaryEntry

        For Each de In UserList

			u = de.Value
			' A comma goes only between entries, giving "name|rights,name|rights"; an empty
			' UserList returns "".
			If sUsers <> "" Then sUsers = sUsers & ","
			sUsers = sUsers & u.username & "|" & u.Rights.ToString

		Next


		Return sUsers

	End Function

	Public Sub phoneWebLog(ByRef CIDName As String, ByRef CIDNumber As String, ByRef line As Short)
		Dim name As String = ""
		Dim num As String = ""
		Dim info As String = ""
		Dim cInsert As String = ""

		On Error Resume Next

		' This strips the caller-ID prefix, so "Number: 5551234" becomes "5551234".
		num = Replace(CIDNumber, "Number: ", "").Trim
		name = CIDName.Trim

  ' The section is per line, such as "LastCaller-1", so each call overwrites that line's previous
  ' caller.
  SaveSettingWithFile("LastCaller-" & line.ToString, "CIDName", name, PluginINI)
  SaveSettingWithFile("LastCaller-" & line.ToString, "CIDNumber", CleanNumber(num, False), PluginINI)
  SaveSettingWithFile("LastCaller-" & line.ToString, "CallTime", Now, PluginINI)


	End Sub

End Module

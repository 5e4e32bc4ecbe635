' Handles one call record that a PBX device publishes as a HomeSeer device string. Main checks for
' exactly five comma-separated fields. For incoming types it normalizes the number and resolves a
' name from a local SQLite list, falling back to OpenCNAM. A "CID" record, the ring, is announced
' by speech, pushed to the tablet through SendToTablet.vb and logged with type "Call". An "IN"
' record is logged with the type found by the lookup and sent as two text messages through
' SendAnEmail.vb. PhoneNumberType is shared class state, so the lookup must run before the "IN"
' branch logs.
Imports System
Imports System.Text
Imports System.Threading
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Data.SQLite
Imports System.Web.Security.AntiXss

Public Class PbxRecordReceived

    ''' <summary>
    ''' Holds the PhoneNumbers table that GetFromLocalDb searches by Number.
    ''' </summary>
    Dim DatabaseFile As String = "d:\files\maillist\MailList.db3"
    ''' <summary>
    ''' Log database; AddToLogDatabase creates its table and index on first use.
    ''' </summary>
    Dim LogDatabaseFile As String = "d:\files\Lantavan D Web Sites\PhoneCalls.db3"
    ''' <summary>
    ''' Set by GetFromLocalDb to the row's Type, or three spaces on a miss, and overwritten with
    ''' "From Web" when the web fallback runs.
    ''' </summary>
    Dim PhoneNumberType As String

    Sub Main(ByVal Parms As Object)
        '
        ' MainBrain/PbxRecordReceived.vb
        '
        Dim PbxHsDeviceName As String = "tenHsPanPbx01"
        Dim PbxHsDeviceRef As Integer = hs.GetDeviceRef(PbxHsDeviceName)

        ' A reference below 1 is treated as a missing device.
        If PbxHsDeviceRef < 1 Then
            HS.WriteLog("PbxRecordReceived", "Device " & PbxHsDeviceName & " Not Found")
            Exit Sub
        End If
        Dim PbxRecord As String = HS.DeviceString(PbxHsDeviceRef).Trim
        If PbxRecord.Length < 5 Then
            HS.WriteLog("PbxRecordReceived", "Invalid PBX Record: " & PbxRecord)
            Exit Sub
        End If
        '
        ' now parse out the fields
        '
        Dim PbxFields As String() = PbxRecord.Split(Convert.ToChar(","))
        ' Field 0 is the record type, field 1 the number and field 4 the duration in seconds sent
        ' in the text; a name containing a comma fails this check.
        If PbxFields.Length <> 5 Then
            HS.WriteLog("PbxRecordReceived", "Invalid PBX Record: " & PbxRecord)
            Exit Sub
        End If
        '
        Dim CallerName As String = ""
        If (PbxFields(0).Trim).ToUpper = "CID" Or (PbxFields(0).Trim).ToUpper = "IN" Then  ' only works for incoming calls
            '
            Dim PhoneNumber As String = PbxFields(1).Trim
            ' A 7-digit number gets the 314 prefix, so "5550123" becomes "3145550123". An 11-digit
            ' one drops its first character, so "15555550123" becomes "5555550123". Other lengths
            ' pass through and are rejected by GetFromOpenCNAM.
            If PhoneNumber.Length = 7 Then PhoneNumber = "314" & PhoneNumber
            If PhoneNumber.Length = 11 Then PhoneNumber = PhoneNumber.Substring(1, 10)
            ' need to clean up the number.  7, 10 and 11 digit numbers, convert to 10 without any spaces
            CallerName = GetFromLocalDb(PhoneNumber)
            ' A local name shorter than 3 characters counts as a miss. The type becomes "From Web"
            ' even if the web lookup then returns empty.
            If CallerName.Length < 3 Then
                CallerName = GetFromOpenCNAM(PhoneNumber)
                PhoneNumberType = "From Web"
            Else
                ' not new caller, Local Database has record
            End If
        End If
        '
        Select Case (PbxFields(0).Trim).ToUpper
            Case "CID"
                HS.SpeakEx(38, "House Phone is Ringing", False, "")
                ' The "call from" push is sent only for a name longer than 1 character.
                If CallerName.Length > 1 Then
                    HS.RunScriptFunc("SendToTablet.vb", "Main", "SpeakCall From " & CallerName, True, True)
                End If
                ' Formatting uses raw field 1, not the normalized number, so an 11-digit raw
                ' number shows its leading "1." prefix. The text follows "PbxRecord" with no space
                ' between.
                HS.RunScriptFunc("SendToTablet.vb", "Main", "PbxRecord" & FormatPhoneNumber(PbxFields(1)) & "  " & CallerName, True, True)
                ' A ring is always logged with type "Call", not the looked-up type.
                AddToLogDatabase(FormatPhoneNumber(PbxFields(1)), CallerName, "Call")
            Case "IN"
                AddToLogDatabase(FormatPhoneNumber(PbxFields(1)), CallerName, PhoneNumberType)
                ' The tilde-separated string carries the label, the recipient and the text, and
                ' each of the two calls sends to one recipient.
                HS.RunScriptFunc("SendAnEmail.vb", "Main", "Call~5555550100@txt.att.net~" & FormatPhoneNumber(PbxFields(1)) & "  " & CallerName & "  " & PbxFields(4) & " seconds.  #6*100", True, True)
                HS.RunScriptFunc("SendAnEmail.vb", "Main", "Call~5555550101@txt.att.net~" & FormatPhoneNumber(PbxFields(1)) & "  " & CallerName & "  " & PbxFields(4) & " seconds.  #6*100", True, True)

        End Select
    End Sub

    ''' <summary>
    ''' Opens its own connection for each call, creates the PhoneLog table and its DateTime index if
    ''' absent, then inserts one row. The timestamp uses "yyyyMMddHHmmss", so sorting the text
    ''' column also sorts by time.
    ''' </summary>
    Private Sub AddToLogDatabase(pPhoneNumber As String, pCallerName As String, pCallerType As String)
        Dim cmd As SQLiteCommand
        Dim connection As SQLiteConnection
        Dim ssql As New System.Text.StringBuilder
        '
        ' log database is hardcoded.
        connection = New SQLiteConnection
        connection.ConnectionString = "data source=" & Chr(34) & LogDatabaseFile & Chr(34)
        connection.Open()

        cmd = New SQLiteCommand("PRAGMA legacy_file_format = OFF", connection)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ssql.Clear()
        ssql = ssql.Append("CREATE TABLE IF NOT EXISTS PhoneLog (")
        ssql = ssql.Append("DateTime Text,Number Text,Name Text,Type Text)")
        cmd = New SQLiteCommand(ssql.ToString, connection)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        '
        ssql.Clear()
        ssql = ssql.Append("CREATE INDEX IF NOT EXISTS NumberIndex ON PhoneLog (DateTime DESC)")
        cmd = New SQLiteCommand(ssql.ToString, connection)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        '
        ssql.Clear()
        ssql = ssql.Append("INSERT INTO PhoneLog (DateTime,Number,Name,Type) VALUES (")
        ssql = ssql.Append("@DateTime")
        ssql = ssql.Append(",@Number")
        ssql = ssql.Append(",@Name")
        ssql = ssql.Append(",@Type)")
        cmd = New SQLiteCommand(ssql.ToString, connection)
        cmd.Parameters.AddWithValue("@DateTime", Format(Now, "yyyyMMddHHmmss"))
        ' Appending "" turns a Nothing argument into an empty string before binding.
        cmd.Parameters.AddWithValue("@Number", pPhoneNumber & "")
        cmd.Parameters.AddWithValue("@Name", pCallerName & "")
        cmd.Parameters.AddWithValue("@Type", pCallerType & "")
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        connection.Close()
        connection.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the Name of the first row whose Number equals the argument, with "" on a miss. As a
    ''' side effect it sets PhoneNumberType, which the "IN" branch of Main later logs.
    ''' </summary>
    Function GetFromLocalDb(pPhoneNumber As String) As String
        Dim sPhoneNumber As String
        sPhoneNumber = pPhoneNumber
        Dim cmd As SQLiteCommand
        Dim rdr As SQLiteDataReader
        Dim connection As SQLiteConnection
        Dim ssql As String
        '
        connection = New SQLiteConnection
        connection.ConnectionString = "data source=" & Chr(34) & DatabaseFile & Chr(34)
        connection.Open()

        '
        ssql = "SELECT * FROM PhoneNumbers WHERE Number=@Number"
        cmd = New SQLiteCommand(ssql, connection)
        cmd.Parameters.AddWithValue("@Number", sPhoneNumber)
        rdr = cmd.ExecuteReader()
        If rdr.Read Then
            ' A NULL column comes back as DBNull, whose ToString is empty, so a row with no name
            ' reads as a miss in Main.
            GetFromLocalDb = CObj(rdr("Name")).ToString
            PhoneNumberType = CObj(rdr("Type")).ToString
        Else
            GetFromLocalDb = ""
            PhoneNumberType = "   "
        End If
        connection.Close()
        '
        HS.WriteLog("PbxRecordRcvd", "Result from DB: " & GetFromLocalDb)
        Return GetFromLocalDb
    End Function

    ''' <summary>
    ''' Unlike the version in GetCallerId.vb, it makes a single request that always carries
    ''' credentials, and only for exactly 10 characters.
    ''' </summary>
    Function GetFromOpenCNAM(ByVal PhoneNumber As String) As String
        '
        ' MainBrain/GetFromOpenCNAM.vb

        Dim sRc As String = "" ' So Far

        If Not (PhoneNumber.Length = 10) Then
            HS.WriteLog("GetFromOpenCNAM", "Supplied parameter not 10 digits exactly: " & PhoneNumber.ToString)
            Return ("")
        End If
        '
        sRc = SendOpenCNAM(PhoneNumber)

        Return (sRc)
        '

    End Function

    ''' <summary>
    ''' Returns the raw body on HTTP 200 and logs it; Main uses that text as the caller name without
    ''' parsing it. Errors are classified by the status code found in the exception message, and
    ''' each path returns "".
    ''' </summary>
    Function SendOpenCNAM(ByVal sPhoneNumber As String) As String
        Dim sRc As String = ""
        Dim data As String = ""
        '
        Dim objRequest As HttpWebRequest
        Dim objResponse As HttpWebResponse
        Dim RemoteReturnCode As Integer
        '
        '
        Dim BaseURL As String = " https://api.opencnam.com/v3/phone/"
        Dim AuthToken As String = "?account_sid=YOUR_ACCOUNT_SID&auth_token=YOUR_AUTH_TOKEN"
        '
        Dim sURL As String = BaseURL & sPhoneNumber
        sURL = sURL & AuthToken
        '
        Try
            objRequest = System.Net.WebRequest.Create(sURL)
            ' The one-second timeout, in milliseconds, makes a slow reply fall into the generic
            ' failure branch.
            objRequest.ContentType = "text/html"
            objRequest.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            objRequest.Method = "GET"
            objRequest.Timeout = 1000
            objRequest.AllowAutoRedirect = True
            '
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
            Try
                RemoteReturnCode = objResponse.StatusCode
                '
                If RemoteReturnCode = 200 Then ' Successful Download, get the data
                    data = New StreamReader(objResponse.GetResponseStream).ReadToEnd
                    '
                    HS.WriteLog("SendOpenCNAM", "Web Returned: " & data)
                Else
                    Return "" ' just return failure
                End If
            Finally
                objResponse.Close()
            End Try
            '
        Catch ex As Net.WebException

            If ex.Message.Contains("(404)") Then
                Return ""
            ElseIf ex.Message.Contains("(401)") Then ' authorization failed due to lack of  tokens
                HS.WriteLog("SendOpenCNAM", "Authorization Failed, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(400)") Then ' invalid phone number
                HS.WriteLog("SendOpenCNAM", "Invalid Phone Number, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(403)") Then ' exceeded request limit
                HS.WriteLog("SendOpenCNAM", "Exceeded Request Limit, URL: " & BaseURL & sPhoneNumber)
                Return ""
            ElseIf ex.Message.Contains("(402)") Then ' Account is deliquent
                HS.WriteLog("SendOpenCNAM", "Account is Deliquent, URL: " & BaseURL & sPhoneNumber)
                Return ""
            Else
                HS.WriteLog("SendOpenCNAM", "HTTP Request Failed: " & ex.ToString)
                Return "" ' Failure
            End If
        End Try
        '
        Return (data)

    End Function

    ''' <summary>
    ''' An empty RawNumber has no prefix and gives two spaces. A leading 0
    ''' or 1 becomes a prefix such as "1.". Digits are cut at the first "*". Examples: "15555550123"
    ''' gives "1.555.555.0123"; "5550123" gives "555.0123". With 8 or 9 digits, only the first 7 are
    ''' shown, plus a trailing space. With more than 10, only the first 10 are shown, plus a space.
    ''' Under 5 digits gives two spaces. With 5 or 6 digits, the prefix goes after the number.
    ''' </summary>
    Private Function FormatPhoneNumber(RawNumber As String) As String
        '
        ' Have to deal with a couple of difference formats.  7 digits, 10 digits, 11 digits with a one

        Dim PhoneNumber As String
        Dim CountryCode As String
        '
        If RawNumber.StartsWith("0") Or RawNumber.StartsWith("1") Then
            PhoneNumber = RawNumber.Substring(1)
            CountryCode = RawNumber.Substring(0, 1) & "."
        Else
            PhoneNumber = RawNumber
            CountryCode = ""
        End If
        ' The "*" cut comes after the prefix is removed, so "1555*12" keeps "555", and with 3
        ' digits it returns two spaces, losing the prefix.
        Dim Tp As Integer = PhoneNumber.IndexOf("*")
        If Tp > -1 Then PhoneNumber = PhoneNumber.Substring(0, Tp)

        Select Case PhoneNumber.Length
            Case 10
                Return CountryCode & PhoneNumber.Substring(0, 3) & "." & PhoneNumber.Substring(3, 3) & "." & PhoneNumber.Substring(6, 4)
            Case 7
                Return CountryCode & PhoneNumber.Substring(0, 3) & "." & PhoneNumber.Substring(3, 4)
            Case 8, 9
                Return CountryCode & PhoneNumber.Substring(0, 3) & "." & PhoneNumber.Substring(3, 4) & " "
            Case Is > 10
                Return CountryCode & PhoneNumber.Substring(0, 3) & "." & PhoneNumber.Substring(3, 3) & "." & PhoneNumber.Substring(6, 4) & " "
            Case Is < 5
                Return "  "
            Case Else
                Return PhoneNumber & CountryCode
        End Select
    End Function


End Class

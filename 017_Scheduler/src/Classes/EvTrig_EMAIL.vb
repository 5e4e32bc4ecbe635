' Matches an incoming mail record against the sender, subject and body settings held in the public
' fields, and on a match copies that mail into the TriggerTrue_* fields for later use. TriggerTrue
' tests the sender first, then the subject and body through TextMatch, which sends pattern cases
' to RegexMatch; any failed test returns False before the stored mail is touched. BuildUI draws
' controls whose base names are the keys ProcessPostUI reads back, so a renamed control must be
' renamed in both places. FormatUI gives the one-line summary the pages show.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Classes

    ''' <summary>
    ''' A trigger on a received e-mail (a TYPE_POP_MAIL record that the mail checker hands to
    ''' Trigger.HandlePOP). The sender, the subject and the body are each matched in their own way:
    ''' the sender from anybody, as a contained address or as a regular expression; subject and body
    ''' as contained text (with or without case) or as a regular expression. An empty subject or body
    ''' matches anything. When it fires, the mail is kept (TriggerTrue_*) for the e-mail command
    ''' action of the same event.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_EMAIL
        Inherits EvTrig_Common

        ''' <summary>
        ''' Saved settings; the _Anybody, _RegEx and _CaseSensitive flags choose how the matching
        ''' string beside them is read in TriggerTrue.
        ''' </summary>
        Public EmailFrom As String = ""
        Public EmailFrom_Anybody As Boolean
        Public EmailFrom_RegEx As Boolean
        Public EmailSubject As String = ""
        Public EmailSubject_CaseSensitive As Boolean
        Public EmailSubject_RegEx As Boolean
        Public EmailBody As String = ""
        Public EmailBody_CaseSensitive As Boolean
        Public EmailBody_RegEx As Boolean

        ''' <summary>
        ''' The mail that last fired the trigger: when it came, its plain text body and its HTML body
        ''' ("" when the body is not HTML). Not saved.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore, NonSerialized()> Public TriggerTrue_Time As Date
        <Newtonsoft.Json.JsonIgnore, NonSerialized()> Public TriggerTrue_Body As String = ""
        ''' <summary>
        ''' Written together with TriggerTrue_Body on every fire, so whichever one the new mail does
        ''' not use is emptied rather than left over from an earlier mail.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore, NonSerialized()> Public TriggerTrue_BodyHTML As String = ""
        <Newtonsoft.Json.JsonIgnore, NonSerialized()> Public TriggerTrue_From As String = ""
        <Newtonsoft.Json.JsonIgnore, NonSerialized()> Public TriggerTrue_Subject As String = ""

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_POP_MAIL
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "An E-Mail is Received..."
            End Get
        End Property

        Public Overrides ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' No sub-types, so TriggerSubType takes no part in matching.
        ''' </summary>
        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Return ""
            End Get
        End Property

        Protected Overrides Function IsConfigured() As Boolean
            ' As a condition it is never complete, because it only makes sense at the moment a
            ' mail arrives.
            If Condition Then Return False
            If EmailFrom_Anybody Then Return True
            Return Not StringIsNullOrEmpty(EmailFrom)
        End Function

        ''' <summary>
        ''' True when the mail matches sender, subject and body.
        ''' </summary>
        Public Function TriggerTrue(ByVal Mail As eMailEntry, ByVal TimeVal As Date) As Boolean
            If Mail Is Nothing Then Return False
            ' A refusal here stops the test before anything is recorded, so the stored mail stays
            ' as it was.
            If Not CatchUpAllows() Then Return False
            ' Missing mail fields become "" so every later IndexOf and Regex call gets a string.
            Dim sFrom As String = If(Mail.FromAddress, "")
            Dim sSubject As String = If(Mail.Subject, "")
            Dim sBody As String = If(Mail.Body, "")

            If Not EmailFrom_Anybody Then
                ' With sender matching on but nothing to match, no mail can fire the trigger,
                ' which agrees with IsConfigured reporting it unset.
                If StringIsNullOrEmpty(EmailFrom) Then Return False
                If EmailFrom_RegEx Then
                    ' The sender pattern is always tested without case, since False is passed.
                    If Not RegexMatch(sFrom, EmailFrom, False) Then Return False
                Else
                    ' Several senders may be listed, separated by ";" or ",".
                    Dim hit As Boolean = False
                    ' For example "sales; ,news" splits into "sales", " " and "news"; the blank
                    ' entry trims to "" and is skipped. "news" then hits any sender containing it
                    ' anywhere, such as "newsletter@…", with case ignored.
                    For Each a As String In EmailFrom.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        If a.Trim <> "" AndAlso sFrom.IndexOf(a.Trim, StringComparison.OrdinalIgnoreCase) >= 0 Then hit = True
                    Next
                    If Not hit Then Return False
                End If
            End If
            ' The subject is tested before the body, and either failure leaves the stored mail
            ' unchanged.
            If Not TextMatch(sSubject, EmailSubject, EmailSubject_CaseSensitive, EmailSubject_RegEx) Then Return False
            If Not TextMatch(sBody, EmailBody, EmailBody_CaseSensitive, EmailBody_RegEx) Then Return False

            ' A TimeVal equal to the default Date means no time was given, so the current local
            ' time is used.
            TriggerTrue_Time = If(TimeVal = Nothing, Now, TimeVal)
            TriggerTrue_From = sFrom
            TriggerTrue_Subject = sSubject
            ' Any "<html" or "<body" anywhere in the text, in any case (for example "<BODY>"),
            ' makes the whole body count as HTML.
            If sBody.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 OrElse sBody.IndexOf("<body", StringComparison.OrdinalIgnoreCase) >= 0 Then
                TriggerTrue_BodyHTML = sBody
                TriggerTrue_Body = ""
            Else
                TriggerTrue_Body = sBody
                TriggerTrue_BodyHTML = ""
            End If
            Return True
        End Function

        Private Shared Function TextMatch(ByVal Text As String, ByVal Pattern As String, ByVal CaseSensitive As Boolean, ByVal IsRegEx As Boolean) As Boolean
            ' An empty pattern accepts anything, which is how an unset subject or body passes.
            If StringIsNullOrEmpty(Pattern) Then Return True
            If IsRegEx Then Return RegexMatch(Text, Pattern, CaseSensitive)
            ' Plain text is a substring test: with case ignored, "alarm" matches the subject
            ' "ALARM tripped"; with case sensitive it does not.
            Return Text.IndexOf(Pattern, If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) >= 0
        End Function

        Private Shared Function RegexMatch(ByVal Text As String, ByVal Pattern As String, ByVal CaseSensitive As Boolean) As Boolean
            Try
                ' A malformed pattern throws an ArgumentException. It is caught and logged each
                ' time it is tested, and the mail counts as not matching instead of stopping the
                ' test.
                Return Regex.IsMatch(Text, Pattern, If(CaseSensitive, RegexOptions.None, RegexOptions.IgnoreCase))
            Catch ex As ArgumentException
                WriteMon("Warning", "E-mail trigger regular expression is not valid: " & Pattern, "", 0, "BravoBex", 0, True)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The sender text box and its regular-expression box appear only while "From anybody" is
        ''' off. Each control id is its base name plus sUnique.
        ''' </summary>
        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                Dim cb As New clsJQuery.jqCheckBox("FromAnybody" & sUnique, "From anybody", "Events", True, True)
                cb.checked = EmailFrom_Anybody
                sb.Append(cb.Build)
                If Not EmailFrom_Anybody Then
                    sb.Append(" From: " & New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", EmailFrom, "Events", 30, True).Build)
                    cb = New clsJQuery.jqCheckBox("FromRegEx" & sUnique, "Regular expression", "Events", True, True)
                    cb.checked = EmailFrom_RegEx
                    sb.Append(cb.Build)
                End If
                sb.Append("<br>Subject: " & New clsJQuery.jqTextBox("EmailSubject" & sUnique, "text", EmailSubject, "Events", 30, True).Build)
                cb = New clsJQuery.jqCheckBox("SubjectCase" & sUnique, "Case sensitive", "Events", True, True)
                cb.checked = EmailSubject_CaseSensitive
                sb.Append(cb.Build)
                cb = New clsJQuery.jqCheckBox("SubjectRegEx" & sUnique, "Regular expression", "Events", True, True)
                cb.checked = EmailSubject_RegEx
                sb.Append(cb.Build)
                sb.Append("<br>Body: " & New clsJQuery.jqTextBox("EmailBody" & sUnique, "text", EmailBody, "Events", 30, True).Build)
                cb = New clsJQuery.jqCheckBox("BodyCase" & sUnique, "Case sensitive", "Events", True, True)
                cb.checked = EmailBody_CaseSensitive
                sb.Append(cb.Build)
                cb = New clsJQuery.jqCheckBox("BodyRegEx" & sUnique, "Regular expression", "Events", True, True)
                cb.checked = EmailBody_RegEx
                sb.Append(cb.Build)
            Catch ex As Exception
                sb.Append("Error building E-Mail UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Only keys found in the post change a setting; any field that is missing keeps its value.
        ''' The return is "" on success or an error message.
        ''' </summary>
        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Dim sb As New StringBuilder
            Try
                ' PostFields is given the trigger's ID and returns values keyed by the base
                ' control names used in BuildUI.
                Dim f As Dictionary(Of String, String) = PostFields(Data, TriggerID)
                Dim s As String = Nothing
                If f.TryGetValue("EmailFrom", s) Then EmailFrom = s
                If f.TryGetValue("EmailSubject", s) Then EmailSubject = s
                If f.TryGetValue("EmailBody", s) Then EmailBody = s
                If f.TryGetValue("FromAnybody", s) Then EmailFrom_Anybody = IsChecked(s)
                If f.TryGetValue("FromRegEx", s) Then EmailFrom_RegEx = IsChecked(s)
                If f.TryGetValue("SubjectCase", s) Then EmailSubject_CaseSensitive = IsChecked(s)
                If f.TryGetValue("SubjectRegEx", s) Then EmailSubject_RegEx = IsChecked(s)
                If f.TryGetValue("BodyCase", s) Then EmailBody_CaseSensitive = IsChecked(s)
                If f.TryGetValue("BodyRegEx", s) Then EmailBody_RegEx = IsChecked(s)
            Catch ex As Exception
                sb.Append("Error processing e-mail UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Private Shared Function IsChecked(ByVal s As String) As Boolean
            If s Is Nothing Then Return False
            ' The value is trimmed and lowered first, so " On " gives True, while "off", "" or any
            ' other word gives False.
            Select Case s.Trim.ToLower
                Case "checked", "true", "on", "1", "yes" : Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' The wording is built from the settings alone, whether the subject or body is plain text
        ''' or a regular expression.
        ''' </summary>
        Friend Overrides Function FormatUI() As String
            Dim sb As New StringBuilder("An e-mail is received from ")
            If EmailFrom_Anybody Then
                sb.Append("anybody")
            ElseIf StringIsNullOrEmpty(EmailFrom) Then
                sb.Append("(not yet set)")
            Else
                sb.Append(EmailFrom & If(EmailFrom_RegEx, " (regular expression)", ""))
            End If
            If Not StringIsNullOrEmpty(EmailSubject) Then sb.Append(" with a subject containing " & EmailSubject)
            If Not StringIsNullOrEmpty(EmailBody) Then sb.Append(" with a body containing " & EmailBody)
            Return sb.ToString
        End Function

    End Class

End Namespace

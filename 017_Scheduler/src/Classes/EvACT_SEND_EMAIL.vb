' Stores the settings of a scheduled "send an email" action: the recipients, the sender, the
' subject, the body and an attachment. It renders them as an HTML editing form, reads the posted
' form back, and produces readable summaries. When the event fires, it hands the message to
' gSendEmail. BuildUI and ProcessPostUI work as a pair: each post sets one-shot flags that decide
' whether the next BuildUI draws a free-text box or a drop-down list for To, CC and BCC. Blank
' fields fall back to the shared globals gSMTPTo, gSMTPDefSubj and gSMTPDefMess. Several members
' replace a Nothing field or global with "" before reading it.
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Web
Imports Scheduler.Utils

Namespace Classes
    ''' <summary>
    ''' Instances are saved both by the .NET formatter (Serializable, OptionalField) and by
    ''' Newtonsoft.Json (the Json attributes), so field layout and attributes matter when members
    ''' are added.
    ''' </summary>
    <Serializable()> Public Class EvACT_SEND_EMAIL
        Implements EvAct_BASE
        ''' <summary>
        ''' Backs evRef, which Handle also passes to EventName when it logs a send failure.
        ''' </summary>
        Dim mvarevref As Integer
        ''' <summary>
        ''' Backs Action_Order.
        ''' </summary>
        Dim mvaraction_order As Integer
        Dim mvarTriggerGroupID As Short
        Dim mvarActionAdvanced As Boolean
        ''' <summary>
        ''' Bit set of evActMISC flags, read and changed by MiscCheck, Misc_Set, Misc_Clear and the
        ''' Misc property.
        ''' </summary>
        Dim mvar_aMisc As UInt32

        'NOTE: These varibles are only used by the Web interface and never cleared
        '      YOU CANNOT USE THESE VARIBLES IN YOUR UI BUILDING OR RENDERING as they are 1 time use ONLY
        Dim email_to_textbox As Boolean = False
        ''' <summary>
        ''' Each _reset flag records a ticked "Show List" box from the last post. BuildUI clears the
        ''' flag as it reads it and, when an address list exists, switches that row back from a text
        ''' box to the list.
        ''' </summary>
        Dim email_to_textbox_reset As Boolean = False
        Dim email_to_textbox_CC As Boolean = False
        Dim email_to_textbox_CC_reset As Boolean = False
        Dim email_to_textbox_BCC As Boolean = False
        Dim email_to_textbox_BCC_reset As Boolean = False
        ' Version 2 of the object
        ' Added new fields
        <OptionalField(VersionAdded:=2)>
        Public email_subject As String = ""
        ''' <summary>
        ''' Like email_subject above, these fields are marked OptionalField, so data saved before
        ''' they existed still loads. The formatter runs no field initializers on load, which leaves
        ''' such fields as Nothing rather than "". That is why the methods below test each of them
        ''' for Nothing before use.
        ''' </summary>
        <OptionalField(VersionAdded:=2)>
        Public email_body As String = ""
        <OptionalField(VersionAdded:=2)>
        Public email_attachment As String = ""
        <OptionalField(VersionAdded:=2)>
        Public email_to As String = ""
        <OptionalField(VersionAdded:=2)>
        Public email_from As String = ""
        <OptionalField(VersionAdded:=2)>
        Public email_cc As String = ""
        <OptionalField(VersionAdded:=2)>
        Public email_bcc As String = ""
        ''' <summary>
        ''' Backs UIMessage; it can also come back as Nothing after a formatter load, which the
        ''' getter handles.
        ''' </summary>
        Dim mvarMessage As String = ""

        ''' <summary>
        ''' Kept out of JSON output. The getter and setter both turn Nothing into "", so callers
        ''' always read a string.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore>
        Public Property UIMessage As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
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
        ''' Fixed display name, the same for every instance.
        ''' </summary>
        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Send an Email"
            End Get
        End Property
        ''' <summary>
        ''' Tests the bits with a bitwise And. For example, with mvar_aMisc = 5 and a flag of 4, 5
        ''' And 4 = 4, which is non-zero and so True. With a flag of 2, 5 And 2 = 0, which gives
        ''' False.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If (mvar_aMisc And CheckMisc) Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Turns on the given bits and leaves the others unchanged. For example, 1 Or 4 = 5.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = (mvar_aMisc Or Misc)
        End Sub

        ''' <summary>
        ''' Turns off only the given bits. For example, 5 And Not 4 = 1.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = (mvar_aMisc And Not (Misc))
        End Sub

        ''' <summary>
        ''' Raw access to the whole flag word; the setter replaces every bit at once.
        ''' </summary>
        Public Property Misc As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(value As UInt32)
                mvar_aMisc = value
            End Set
        End Property

        Public Property evRef As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(value As Integer)
                mvarevref = value
            End Set
        End Property
        ''' <summary>
        ''' With IgnoreAndPopulate and a default of 0, Json.NET leaves out a zero order when writing
        ''' and sets 0 when the property is missing on read.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate), System.ComponentModel.DefaultValue(0)>
        Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(value As Integer)
                mvaraction_order = value
            End Set
        End Property
        ''' <summary>
        ''' Fixed type tag that identifies this action kind to the rest of the scheduler.
        ''' </summary>
        Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_SEND_EMAIL
            End Get
        End Property
        ''' <summary>
        ''' The getter returns True whatever was assigned, because the setter discards its value;
        ''' every branch below that tests this property reads True.
        ''' </summary>
        Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
        'Can't Save a 'Get' property to the eventsStatus
        Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                ' Starts as configured, and each failed requirement sets it to False. A To address
                ' and a subject are each required, but the global default can stand in for either.
                ' This getter also writes "" into null fields and globals, and it sets or clears
                ' ACTION_CONFIGURED in Misc, so reading it changes state.
                Dim bResult As Boolean = True

                If email_to Is Nothing Then email_to = ""
                If gSMTPTo Is Nothing Then gSMTPTo = ""
                ' Fails only when both the action's To and gSMTPTo are blank after trimming. For
                ' example, email_to = "" with gSMTPTo = "a@b" still passes.
                If String.IsNullOrEmpty(email_to.Trim) AndAlso String.IsNullOrEmpty(gSMTPTo.Trim) Then bResult = False
                If email_subject Is Nothing Then email_subject = ""
                If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
                If String.IsNullOrEmpty(email_subject.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then bResult = False
                If email_body Is Nothing Then email_body = ""
                If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""
                If email_attachment Is Nothing Then email_attachment = ""
                ' The attachment path is tested trimmed, as stored and with gExePath prepended, as
                ' the sender tries it. An empty attachment is allowed, and the body is never required.
                If Not (String.IsNullOrEmpty(email_attachment.Trim)) AndAlso Not IO.File.Exists(email_attachment.Trim) AndAlso Not IO.File.Exists(gExePath & "\" & email_attachment.Trim) Then bResult = False
                ' Mirrors the result into the Misc bit, so code that checks ACTION_CONFIGURED sees
                ' the outcome of the last read of this property.
                If bResult Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Builds the editing form as one HTML table. Its rows are To, then CC and BCC and From in
        ''' advanced mode, then Subject, Message, a Save button and Attach File. Control names are
        ''' suffixed with sUnique, and ProcessPostUI later matches them by their base names. Any
        ''' exception is logged and its text is appended to whatever HTML was already built, so a
        ''' partial form is still returned.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder
            Try
                stb.Append(HTML_StartTable())

                stb.Append(HTML_StartRow)
                If email_to Is Nothing Then email_to = ""
                If email_from Is Nothing Then email_from = ""
                If gSMTPTo Is Nothing Then gSMTPTo = ""
                If email_cc Is Nothing Then email_cc = ""
                If email_bcc Is Nothing Then email_bcc = ""
                Dim r_Value As String = ""
                Dim l_Text As String = ""
                Dim data_out As Object = Nothing
                ' Get_Email_To returns a list whose keys are labels and whose values are
                ' addresses. Nothing and an empty list are treated alike: bList becomes False, and
                ' all three address rows start as text boxes.
                Dim sort_list As SortedList = Get_Email_To()
                Dim bList As Boolean = False
                If Not sort_list Is Nothing Then
                    If sort_list.Count > 0 Then bList = True
                Else
                    bList = False
                End If
                If Not bList Then
                    email_to_textbox = True
                    email_to_textbox_CC = True
                    email_to_textbox_BCC = True
                End If

                Dim found_to As Boolean = False
                Dim found_to_cc As Boolean = False
                Dim found_to_bcc As Boolean = False
                Dim found_server_default As Boolean = False

                ' Looks for each saved address in the list. A saved address that is not found
                ' forces a text box for that row, so a typed address stays visible and editable
                ' instead of being lost in a list that cannot show it.
                If Not sort_list Is Nothing Then
                    If sort_list.Count > 0 Then
                        For i As Integer = 0 To sort_list.Count - 1
                            data_out = sort_list.GetByIndex(i)
                            If data_out IsNot Nothing Then
                                Try
                                    r_Value = data_out.ToString
                                Catch ex As Exception
                                    Continue For
                                End Try
                                If Not r_Value Is Nothing Then
                                    If Not String.IsNullOrEmpty(r_Value.Trim) Then
                                        If Not String.IsNullOrEmpty(email_to.Trim) AndAlso r_Value.Trim.ToLower = email_to.Trim.ToLower Then found_to = True
                                        If Not String.IsNullOrEmpty(email_cc.Trim) AndAlso r_Value.Trim.ToLower = email_cc.Trim.ToLower Then found_to_cc = True
                                        If Not String.IsNullOrEmpty(email_bcc.Trim) AndAlso r_Value.Trim.ToLower = email_bcc.Trim.ToLower Then found_to_bcc = True
                                        If Not String.IsNullOrEmpty(gSMTPTo.Trim) AndAlso r_Value.Trim.ToLower = gSMTPTo.Trim.ToLower Then found_server_default = True
                                        ' The scan stops early only when all four addresses,
                                        ' including gSMTPTo, have been found.
                                        If found_to And found_to_cc And found_to_bcc And found_server_default Then Exit For
                                    End If
                                End If
                            End If
                        Next
                        ' These lines only ever turn flags on, adding to any set earlier in this
                        ' call or by the last post.
                        If Not found_to Then email_to_textbox = True
                        If Not found_to_cc Then email_to_textbox_CC = True
                        If Not found_to_bcc Then email_to_textbox_BCC = True
                    End If
                End If


                ' Runs after the scan, so a ticked "Show List" box wins over a missing match.
                ' Without a list, the row stays a text box even after a reset.
                If email_to_textbox_reset Then
                    email_to_textbox_reset = False
                    If bList Then email_to_textbox = False
                End If

                If email_to_textbox_CC_reset Then
                    email_to_textbox_CC_reset = False
                    If bList Then email_to_textbox_CC = False
                End If

                If email_to_textbox_BCC_reset Then
                    email_to_textbox_BCC_reset = False
                    If bList Then email_to_textbox_BCC = False
                End If

                ' The To row is either a text box with an optional "Show List" check box or a
                ' drop-down list. The CC and BCC rows below repeat the same pattern with their own
                ' flags and fields.
                If email_to_textbox Then

                    ' An empty email_to shows gSMTPTo in the box. Posting the form unchanged then
                    ' stores gSMTPTo into email_to through ProcessPostUI.
                    Dim dcEmailTo As New clsJQuery.jqTextBox("EmailTo" & sUnique, "text", IIf(String.IsNullOrEmpty(email_to.Trim), gSMTPTo, email_to), "Events", 40, True)
                    dcEmailTo.dialogCaption = "Email To"
                    dcEmailTo.toolTip = "Enter ; between multiple addresses"

                    stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                    stb.Append("To:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26))
                    stb.Append(dcEmailTo.Build)

                    If Not sort_list Is Nothing Then
                        If sort_list.Count > 0 Then
                            ' Posted as "Reset" and suffix. A value of "checked" sets
                            ' email_to_textbox_reset, so the next BuildUI shows the list again.
                            Dim EmailToReset As New clsJQuery.jqCheckBox("Reset" & sUnique, "", "Events", True, True)
                            EmailToReset.checked = False
                            stb.Append(EmailToReset.Build & "Show List")
                        End If
                    End If
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                Else
                    'TO
                    Dim dcEmailToList As New clsJQuery.jqDropList("EmailTo" & sUnique, "Events", True)
                    ' A blank first entry, then "(Enter An Address)" with the value "-1".
                    ' ProcessPostUI reads "-1" as a request to switch this row to a text box, and
                    ' it leaves email_to as it was.
                    dcEmailToList.AddItem(" ", " ", True)
                    dcEmailToList.AddItem("(Enter An Address)", "-1", False)
                    ' The server default is offered only when gSMTPTo is non-blank, and it is
                    ' preselected when the scan found it in the list.
                    If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then dcEmailToList.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, found_server_default)
                    For i As Integer = 0 To sort_list.Count - 1
                        data_out = sort_list.GetByIndex(i)
                        If data_out IsNot Nothing Then
                            Try
                                r_Value = data_out.ToString
                            Catch ex As Exception
                                Continue For
                            End Try
                            If Not r_Value Is Nothing Then
                                If Not String.IsNullOrEmpty(r_Value.Trim) Then
                                    l_Text = sort_list.GetKey(i).ToString
                                    ' Each entry shows the list key as its label and posts the
                                    ' list value. An entry is preselected when it equals email_to
                                    ' after trimming and lowercasing.
                                    dcEmailToList.AddItem(l_Text, r_Value, IIf(r_Value.Trim.ToLower = email_to.Trim.ToLower, True, False))
                                End If
                            End If
                        End If
                    Next

                    stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                    stb.Append("To:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26))
                    stb.Append(dcEmailToList.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If

                ' Assigns advanced mode when CC or BCC holds text, so those rows and From are
                ' drawn.
                If Not String.IsNullOrEmpty(email_cc.Trim) Or Not String.IsNullOrEmpty(email_bcc.Trim) Then ActionAdvancedMode = True

                If ActionAdvancedMode Then
                    If email_to_textbox_CC Then

                        ' Unlike the To box, CC and BCC show only their own trimmed values and
                        ' have no global default.
                        Dim dcEmailToCC As New clsJQuery.jqTextBox("EmailToCC" & sUnique, "text", email_cc.Trim, "Events", 40, True)
                        dcEmailToCC.dialogCaption = "To CC"

                        stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                        stb.Append("CC:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("", 26))
                        stb.Append(dcEmailToCC.Build)

                        If Not sort_list Is Nothing Then
                            If sort_list.Count > 0 Then
                                Dim EmailToCCReset As New clsJQuery.jqCheckBox("ResetCC" & sUnique, "", "Events", True, True)
                                EmailToCCReset.checked = False
                                stb.Append(EmailToCCReset.Build & "Show List")
                            End If
                        End If
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                    Else
                        'CC
                        Dim dcEmailToCCList As New clsJQuery.jqDropList("EmailToCC" & sUnique, "Events", True)
                        dcEmailToCCList.AddItem(" ", " ", True)
                        dcEmailToCCList.AddItem("(Enter An Address)", "-1", False)
                        If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then dcEmailToCCList.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, found_server_default)
                        For i As Integer = 0 To sort_list.Count - 1
                            data_out = sort_list.GetByIndex(i)
                            If data_out IsNot Nothing Then
                                Try
                                    r_Value = data_out.ToString
                                Catch ex As Exception
                                    Continue For
                                End Try
                                If Not r_Value Is Nothing Then
                                    If Not String.IsNullOrEmpty(r_Value.Trim) Then
                                        l_Text = sort_list.GetKey(i).ToString
                                        dcEmailToCCList.AddItem(l_Text, r_Value, IIf(r_Value.Trim.ToLower = email_cc.Trim.ToLower, True, False))
                                    End If
                                End If
                            End If
                        Next

                        stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                        stb.Append("CC:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("", 26))
                        stb.Append(dcEmailToCCList.Build)
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                    End If

                    If email_to_textbox_BCC Then

                        Dim dcEmailToBCC As New clsJQuery.jqTextBox("EmailToBCC" & sUnique, "text", email_bcc.Trim, "Events", 40, True)
                        dcEmailToBCC.dialogCaption = "To BCC"

                        stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                        stb.Append("BCC:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("", 26))
                        stb.Append(dcEmailToBCC.Build)

                        If Not sort_list Is Nothing Then
                            If sort_list.Count > 0 Then
                                Dim EmailToBCCReset As New clsJQuery.jqCheckBox("ResetBCC" & sUnique, "", "Events", True, True)
                                EmailToBCCReset.checked = False
                                stb.Append(EmailToBCCReset.Build & "Show List")
                            End If
                        End If
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                    Else
                        'BCC
                        Dim dcEmailToBCCList As New clsJQuery.jqDropList("EmailToBCC" & sUnique, "Events", True)
                        dcEmailToBCCList.AddItem(" ", " ", True)
                        dcEmailToBCCList.AddItem("(Enter An Address)", "-1", False)
                        If Not String.IsNullOrEmpty(gSMTPTo.Trim) Then dcEmailToBCCList.AddItem("Default 'To' Address (" & gSMTPTo.Trim & ")", gSMTPTo.Trim, found_server_default)
                        For i As Integer = 0 To sort_list.Count - 1
                            data_out = sort_list.GetByIndex(i)
                            If data_out IsNot Nothing Then
                                Try
                                    r_Value = data_out.ToString
                                Catch ex As Exception
                                    Continue For
                                End Try
                                If Not r_Value Is Nothing Then
                                    If Not String.IsNullOrEmpty(r_Value.Trim) Then
                                        l_Text = sort_list.GetKey(i).ToString
                                        dcEmailToBCCList.AddItem(l_Text, r_Value, IIf(r_Value.Trim.ToLower = email_bcc.Trim.ToLower, True, False))
                                    End If
                                End If
                            End If
                        Next

                        stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                        stb.Append("BCC:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("", 26))
                        stb.Append(dcEmailToBCCList.Build)
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                    End If
                End If
                If ActionAdvancedMode Then
                    'Email From address
                    stb.Append(HTML_StartRow)
                    ' A blank From is stored as blank. Handle then passes it to gSendEmail
                    ' unchanged.
                    Dim dcEmailFrom As New clsJQuery.jqTextBox("EmailFrom" & sUnique, "text", email_from, "Events", 40, True)
                    dcEmailFrom.dialogCaption = "From address"
                    dcEmailFrom.toolTip = "Email From, leave blank to use default from setup, CAUTION: many ISP's will not allow random from addresses!"
                    stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                    stb.Append("From:")
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("", 26))
                    stb.Append(dcEmailFrom.Build)
                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf)
                End If
                'SUBJECT
                stb.Append(HTML_StartRow)
                If email_subject Is Nothing Then email_subject = ""
                If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
                ' Shows gSMTPDefSubj when the action's subject is blank. As with To, posting it
                ' back stores the shown default into email_subject.
                Dim dcEmailSubject As New clsJQuery.jqTextBox("EmailSubject" & sUnique, "text", IIf(String.IsNullOrEmpty(email_subject.Trim), gSMTPDefSubj, email_subject), "Events", 80, True)
                dcEmailSubject.dialogCaption = "Subject"
                stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                stb.Append("Subject:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26))
                stb.Append(dcEmailSubject.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                'MESSAGE
                stb.Append(HTML_StartRow)
                If email_body Is Nothing Then email_body = ""
                If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""
                stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                stb.Append("Message:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26))
                ' The message area falls back to gSMTPDefMess the same way, at 20 rows by 80
                ' columns.
                stb.Append(FormTextArea("", "EmailBody" & sUnique, IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body), 20, 80))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                'SAVE MESSAGE
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                stb.Append(AddNBSP(1))
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26))
                ' Its post is matched by an empty SaveBody case in ProcessPostUI, while the body
                ' text itself arrives under EmailBody.
                Dim save_message As New clsJQuery.jqButton("SaveBody" & sUnique, "Save Message", "Events", True)

                stb.Append(save_message.Build)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                'ATTACHMENT
                stb.Append(HTML_StartRow)
                If email_attachment Is Nothing Then email_attachment = ""
                ' The selector starts at "/". ProcessPostUI ignores a posted "/" or a blank value,
                ' so browsing without choosing a file keeps the current attachment.
                Dim dcEmailAttach As New clsJQuery.jqLocalFileSelector("EmailAttach" & sUnique, "Events", True)
                dcEmailAttach.path = "/"
                dcEmailAttach.dialogCaption = "Browse"
                stb.Append(HTML_StartCell("", 4, align:=HTML_Align.RIGHT))
                stb.Append("Attach File:")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("", 26))
                stb.Append(dcEmailAttach.Build)
                If Not String.IsNullOrEmpty(email_attachment.Trim) Then
                    ' The current path is HTML-encoded before it is placed in the page.
                    stb.Append(AddNBSP(4) & "Currently: " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment) & "</font>")
                End If
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                stb.Append("</table>" & vbCrLf & vbCrLf)
                If Not ActionAdvancedMode Then
                    stb.Append("<br>" & vbCrLf)
                    stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, evRef.ToString, True))
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Send E-Mail Action/Build UI: " & ex.Message)
                stb.Append("Exception in Send E-Mail Action/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Data is a URL-encoded form post. Only controls whose decoded action ID equals ActionID
        ''' are applied, and a blank Data returns "" without touching state. The return value is
        ''' empty unless an exception occurs, in which case it holds that exception's message.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            If StringIsNullOrEmpty(Data) Then Return ""
            Dim stb As New StringBuilder
            Dim parts As Collections.Specialized.NameValueCollection
            ' Clears the text-box flags so they reflect only this post. Each "-1" choice below
            ' sets its flag again for the next BuildUI.
            email_to_textbox = False
            email_to_textbox_CC = False
            email_to_textbox_BCC = False
            Try
                ' A key posted more than once comes back from NameValueCollection as one value
                ' joined by commas.
                parts = HttpUtility.ParseQueryString(Data)
                If Not parts Is Nothing Then
                    If parts.Count > 0 Then
                        Dim mKey As String
                        Dim mValue As String
                        Dim objInfo As eventsPageBuilder.EventWebControlInfo
                        For ndx = 0 To parts.Count - 1
                            mKey = parts.GetKey(ndx)
                            ' Every value is trimmed here, so stored subjects and bodies lose
                            ' leading and trailing spaces and blank lines.
                            mValue = parts(mKey).Trim
                            If Not StringIsNullOrEmpty(mKey) Then
                                If mKey.Trim = "id" Then Continue For 'STRANGE control called id comes through in editeventactions
                                ' The key is decoded into a base name and an owning trigger or
                                ' action ID. Keys that do not decode are skipped.
                                objInfo = eventsPageBuilder.Util_Get_Control_Info(mKey.Trim)
                                If objInfo.Decoded Then
                                    If objInfo.TriggerORActionID <> ActionID Then Continue For
                                    Select Case objInfo.Name_or_ID
                                        Case "EmailFrom"
                                            If mValue Is Nothing Then mValue = ""
                                            email_from = mValue.Trim
                                        Case "EmailTo"
                                            If mValue Is Nothing Then mValue = ""
                                            ' "-1" is the list's "(Enter An Address)" item. Any
                                            ' other value, including the blank " " item, which
                                            ' trims to "", replaces the stored address.
                                            If mValue.Trim = "-1" Then
                                                email_to_textbox = True
                                            Else
                                                email_to = mValue.Trim
                                            End If
                                        Case "Reset"
                                            ' The check boxes post "checked" in any letter case.
                                            ' Any other value leaves the reset flag as it was.
                                            If mValue.Trim.ToLower = "checked" Then
                                                email_to_textbox_reset = True
                                            End If
                                        Case "EmailToCC"
                                            If mValue Is Nothing Then mValue = ""
                                            If mValue.Trim = "-1" Then
                                                email_to_textbox_CC = True
                                            Else
                                                email_cc = mValue.Trim
                                            End If
                                        Case "ResetCC"
                                            If mValue.Trim.ToLower = "checked" Then
                                                email_to_textbox_CC_reset = True
                                            End If
                                        Case "EmailToBCC"
                                            If mValue Is Nothing Then mValue = ""
                                            If mValue.Trim = "-1" Then
                                                email_to_textbox_BCC = True
                                            Else
                                                email_bcc = mValue.Trim
                                            End If
                                        Case "ResetBCC"
                                            If mValue.Trim.ToLower = "checked" Then
                                                email_to_textbox_BCC_reset = True
                                            End If
                                        Case "EmailSubject"
                                            ' Subject and body are stored even when empty. The
                                            ' blank value then falls back to the global default in
                                            ' FormatUI and Handle.
                                            email_subject = mValue
                                        Case "EmailBody"
                                            email_body = mValue
                                        Case "SaveBody"
                                        Case "EmailAttach"
                                            ' A leading "/" is forced before FixPath. For example,
                                            ' "a.txt" becomes "/a.txt", while "/a.txt" is kept as
                                            ' is. An empty selection, or the selector's start path
                                            ' "/", keeps the current attachment.
                                            If String.IsNullOrEmpty(mValue.Trim) OrElse mValue.Trim = "/" Then Continue For
                                            If mValue.Trim.StartsWith("/") Then
                                                email_attachment = mValue.Trim
                                            Else
                                                email_attachment = "/" & mValue.Trim
                                            End If
                                            email_attachment = FixPath(email_attachment)
                                    End Select
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Send E-Mail Action/Process Post UI: " & ex.Message)
                stb.Append("Exception in Send E-Mail Action/Process Post UI: " & ex.Message)
            End Try

            Return stb.ToString

        End Function

        ''' <summary>
        ''' Short plain summary. Unlike FormatUI, it prints email_to with no fallback to gSMTPTo and
        ''' never shows the body text. VB string "&lt;&gt;" treats Nothing as equal to "", so a null
        ''' field simply omits its clause.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS

            Dim stb As New StringBuilder

            stb.Append("Send an Email to " & HttpUtility.HtmlEncode(email_to))
            If email_cc <> "" Then
                stb.Append(" and CC " & HttpUtility.HtmlEncode(email_cc))
            End If

            If email_bcc <> "" Then
                stb.Append(" and BCC " & HttpUtility.HtmlEncode(email_bcc))
            End If

            If email_subject <> "" Then
                stb.Append("<br>With subject:" & HttpUtility.HtmlEncode(email_subject))
            End If

            ' The body is only flagged as present. A blank body says "with no message", even when
            ' gSMTPDefMess would be sent.
            If email_body <> "" Then
                stb.Append("<br>(Edit to see the message)")
            Else
                stb.Append(" with no message")
            End If

            If email_attachment <> "" Then
                stb.Append("<br>With attachment: " & HttpUtility.HtmlEncode(email_attachment))
            End If

            Return stb.ToString

        End Function

        ''' <summary>
        ''' Builds the HTML description shown in the event list. It uses the same To and subject
        ''' fallbacks as Handle and marks missing parts with the event_Txt_Error style. It previews
        ''' the body and checks on disk whether the attachment exists. Exceptions are logged and
        ''' appended to the returned text.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder
            Try
                stb.Append("Send an Email")
                If email_to Is Nothing Then email_to = ""
                If gSMTPTo Is Nothing Then gSMTPTo = ""
                ' The error text appears only when neither the action nor the global default
                ' supplies an address, which matches the To check in ActionConfigured.
                If String.IsNullOrEmpty(email_to.Trim) AndAlso String.IsNullOrEmpty(gSMTPTo.Trim) Then
                    stb.Append(" to " & HTML_Font("", "", "event_Txt_Error") & "(No Email TO Address Provided)</font>")
                Else
                    stb.Append(" to " & HTML_Font("", "", "event_Txt_Selection"))
                    If String.IsNullOrEmpty(email_to.Trim) Then
                        stb.Append(HttpUtility.HtmlEncode(gSMTPTo.Trim))
                    Else
                        stb.Append(HttpUtility.HtmlEncode(email_to.Trim))
                    End If
                    stb.Append("</font>")
                End If

                If email_from <> "" Then
                    stb.Append(" From " & HttpUtility.HtmlEncode(email_from))
                End If
                If ActionAdvancedMode Then
                    If email_cc Is Nothing Then email_cc = ""
                    If email_bcc Is Nothing Then email_bcc = ""
                    ' The CC and BCC parts share one indented line. The word "and" joins them only
                    ' when both are present, for example "with CC to a and BCC to b".
                    If Not String.IsNullOrEmpty(email_cc.Trim) Or Not String.IsNullOrEmpty(email_bcc.Trim) Then
                        stb.Append("<br>" & vbCrLf & AddNBSP(4))
                        Dim started As Boolean = False
                        If Not String.IsNullOrEmpty(email_cc.Trim) Then
                            stb.Append("with CC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_cc.Trim) & "</font>")
                            started = True
                        End If
                        If Not String.IsNullOrEmpty(email_bcc.Trim) Then
                            If started Then
                                stb.Append(" and BCC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                            Else
                                stb.Append("with BCC to " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_bcc.Trim) & "</font>")
                            End If
                        End If
                    End If
                End If

                stb.Append("<br>" & vbCrLf)
                If email_subject Is Nothing Then email_subject = ""
                If gSMTPDefSubj Is Nothing Then gSMTPDefSubj = ""
                If String.IsNullOrEmpty(email_subject.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefSubj.Trim) Then
                    stb.Append(AddNBSP(4) & "with the subject " & HTML_Font("", "", "event_Txt_Error") & "(No Email SUBJECT Provided)</font>")
                Else
                    stb.Append(AddNBSP(4) & "with the subject " & HTML_Font("", "", "event_Txt_Selection"))
                    If String.IsNullOrEmpty(email_subject.Trim) Then
                        stb.Append(HttpUtility.HtmlEncode(gSMTPDefSubj.Trim))
                    Else
                        stb.Append(HttpUtility.HtmlEncode(email_subject.Trim))
                    End If
                    stb.Append("</font>")
                End If

                If email_attachment Is Nothing Then email_attachment = ""
                If email_body Is Nothing Then email_body = ""
                If gSMTPDefMess Is Nothing Then gSMTPDefMess = ""
                ' A blank body with no global default assigns advanced mode, so the
                ' missing-content error below is shown.
                If String.IsNullOrEmpty(email_body.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) Then ActionAdvancedMode = True
                If Not ActionAdvancedMode AndAlso Not String.IsNullOrEmpty(email_attachment.Trim) Then stb.Append(" " & HTML_Font("", "", "event_Txt_Option") & " and a file attachment</font>")
                If ActionAdvancedMode Then
                    stb.Append("<br>" & vbCrLf)
                    If String.IsNullOrEmpty(email_body.Trim) AndAlso String.IsNullOrEmpty(gSMTPDefMess.Trim) Then
                        stb.Append(AddNBSP(4) & "and message " & HTML_Font("", "", "event_Txt_Error") & "(No Email CONTENT Provided)</font>")
                    Else
                        stb.Append("<br>" & vbCrLf)
                        stb.Append(HTML_StartTable())
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("", 8, HTML_Align.RIGHT, False))
                        stb.Append(AddNBSP(4) & "Message:")
                        stb.Append("</td>")
                        stb.Append(HTML_StartCell("", 22, HTML_Align.LEFT, False))
                        stb.Append(HTML_Font("", "", "event_Txt_Selection"))

                        ' The preview uses the same body fallback as Handle.
                        Dim T_Body As String = IIf(String.IsNullOrEmpty(email_body.Trim), gSMTPDefMess, email_body)

                        If T_Body Is Nothing Then T_Body = ""

                        If String.IsNullOrEmpty(T_Body.Trim) Then
                            stb.Append(AddNBSP(4))
                        Else
                            ' Encoding happens before "<br>" is added, so the tags stay real
                            ' markup while any markup in the body is escaped. Only CRLF pairs
                            ' become line breaks.
                            T_Body = HttpUtility.HtmlEncode(T_Body)
                            T_Body = T_Body.Replace(vbCrLf, "<br>" & vbCrLf)
                            If T_Body.Contains("<br>" & vbCrLf) Then
                                Dim sParts() As String = Nothing
                                sParts = Split(T_Body, "<br>" & vbCrLf)
                                If sParts Is Nothing Then
                                    stb.Append(T_Body)
                                Else
                                    If sParts.Length < 7 Then
                                        stb.Append(T_Body)
                                    Else
                                        T_Body = ""
                                        T_Body &= sParts(0) & "<br>" & vbCrLf
                                        T_Body &= sParts(1) & "<br>" & vbCrLf
                                        T_Body &= sParts(2) & "<br>" & vbCrLf
                                        T_Body &= HTML_Font("", "", "event_Txt_String") & " ... (Edit the Action to View Entire Message) ...</font><br>" & vbCrLf
                                        T_Body &= sParts(sParts.Length - 3) & "<br>" & vbCrLf
                                        T_Body &= sParts(sParts.Length - 2) & "<br>" & vbCrLf
                                        T_Body &= sParts(sParts.Length - 1) & "<br>" & vbCrLf
                                        stb.Append(T_Body)
                                    End If
                                End If
                            Else
                                stb.Append(T_Body)
                            End If
                        End If
                        stb.Append("</font>")
                        stb.Append("</td>")
                        stb.Append("</tr>" & vbCrLf)
                        stb.Append("</table>" & vbCrLf)
                    End If
                    ' The attachment's existence is checked on disk each time the summary is
                    ' built.
                    If Not String.IsNullOrEmpty(email_attachment.Trim) Then
                        stb.Append("<br>" & vbCrLf)
                        ' A path that already starts with gExePath (ignoring case) is checked as
                        ' stored. Any other path has gExePath prepended with no separator added.
                        ' For example, gExePath "C:\App" and "\data\a.txt" give
                        ' "C:\App\data\a.txt".
                        If email_attachment.Trim.ToLower.StartsWith(gExePath.ToLower) Then
                            If Not (IO.File.Exists(email_attachment.Trim)) Then
                                stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(email_attachment.Trim) & " does not exist.)</font>")
                            Else
                                stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                            End If
                        Else
                            If Not (IO.File.Exists(gExePath & email_attachment.Trim)) Then
                                stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Error") & "(Email attachment " & HttpUtility.HtmlEncode(gExePath & email_attachment.Trim) & " does not exist.)</font>")
                            Else
                                stb.Append(AddNBSP(4) & "with attachment " & HTML_Font("", "", "event_Txt_Selection") & HttpUtility.HtmlEncode(email_attachment.Trim) & "</font>")
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Send E-Mail Action/Format UI: " & ex.Message)
                stb.Append("Exception in Send E-Mail Action/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        ''' <summary>
        ''' Returns Nothing. BuildUI treats this the same as an empty list, so all three address
        ''' rows are drawn as text boxes.
        ''' </summary>
        Private Function Get_Email_To() As System.Collections.SortedList
            Return Nothing
        End Function


        ''' <summary>
        ''' Sends the message when the event runs. It fills blanks from the globals, substitutes
        ''' $ip, and passes everything to gSendEmail.aq. True means aq returned without throwing.
        ''' Any exception is logged with the event's name and gives False, so the caller gets no
        ''' exception.
        ''' </summary>
        Public Function Handle() As Boolean
            Try
                Dim subject_str As String = ""
                Dim message_str As String = ""
                Dim s_Message As String = ""
                Dim SendTo As String = ""
                If email_attachment Is Nothing Then email_attachment = ""
                If email_body Is Nothing Then email_body = ""
                If email_subject Is Nothing Then email_subject = ""
                If email_to Is Nothing Then email_to = ""
                If email_cc Is Nothing Then email_cc = ""
                If email_bcc Is Nothing Then email_bcc = ""
                If email_from Is Nothing Then email_from = ""

                ' A subject or body that is blank after trimming is replaced by gSMTPDefSubj or
                ' gSMTPDefMess. A non-blank value is sent untrimmed.
                subject_str = email_subject
                If String.IsNullOrEmpty(subject_str.Trim) Then subject_str = gSMTPDefSubj
                message_str = email_body
                If String.IsNullOrEmpty(message_str.Trim) Then message_str = gSMTPDefMess
                ' The test lowercases the message, so "$IP" also triggers the lookup. The
                ' replacement text is an IPv4 address that GetIPv4_6 selects from this host's DNS
                ' entry.
                If message_str.ToLower.Contains("$ip") Then
                    s_Message = GetIPv4_6(System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName), Net.Sockets.AddressFamily.InterNetwork).ToString.Trim
                    message_str = FindReplace(message_str, "$ip", s_Message)
                End If

                ' The fallback matches FormatUI: a blank To is sent to gSMTPTo.
                If String.IsNullOrEmpty(email_to.Trim) Then
                    SendTo = gSMTPTo
                Else
                    SendTo = email_to.Trim
                End If
                ' CC, BCC, From and the attachment path go to aq exactly as stored, with no
                ' gExePath resolution here.
                gSendEmail.aq(SendTo, email_from, subject_str, message_str, email_cc, email_bcc, email_attachment)
                Return True
            Catch ex As Exception
                WriteMon("Error", "Event " & EventName(evRef) & " failed to send email: " & ex.Message)
                Return False
            End Try
        End Function

    End Class
End Namespace

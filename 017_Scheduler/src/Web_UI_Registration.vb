' Builds and handles a registration web page that takes the user through license activation and
' then user-information entry. GetPage picks a sub-page from the "page" query value and wraps it
' in a title bar, an "errormessage" div and the page's outer div. With no query it shows a status
' summary; the other sub-pages are the online license form, the user-info form and a completion
' notice. Each form's submit button posts back with an "id" equal to the button name, and
' postBackProc acts on that id. For "buttononline" it registers the license and, on success,
' redirects to the user-info sub-page; for "userinfo" it sends the entered fields and redirects to
' the completion sub-page on code "100". The form and the postback share field names built from
' userinfodata, so the enum order and the array order must stay aligned.
Imports System.Web
Imports PageBuilderAndMenu

Public Class Web_UI_Registration
    Inherits clsPageBuilder
    Public Const PAGE_NAME As String = "registration"

    ''' <summary>
    ''' Each value is an index into userinfodata, so company = 0 selects "Company" and zip = 11
    ''' selects "Zip". Reordering the enum or the array without the other would read the wrong form
    ''' field into the registration call.
    ''' </summary>
    Private Enum useritem
        company = 0
        First
        Last
        email
        telephone
        address
        address2
        address3
        city
        state
        country
        zip
    End Enum

    ''' <summary>
    ''' Labels for the user-info form, one row each in this order. The same strings, with spaces
    ''' turned into underscores, become the input names, for example "First Name" becomes
    ''' "First_Name".
    ''' </summary>
    Private userinfodata As String() = {"Company", "First Name", "Last Name", "Email", "Telephone", _
                                       "Address", "Address 2", "Address 3", "City", "State", "Country", "Zip"}


    'dim the constructor
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Data is the url-encoded postback body. Whatever branch runs, the method ends by returning
    ''' the base class's postBackProc for the same state and data, so any pageCommands or
    ''' divToUpdate entries are queued before that call.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection
        parts = HttpUtility.ParseQueryString(Data)

        ' Without a parsed collection there is nothing to dispatch on, so the base handler is used
        ' directly.
        If (parts Is Nothing) Then
            Return MyBase.postBackProc(state, Data)
        End If

        ' A missing "id" gives Nothing, which matches neither case, so only the base call at the
        ' end runs.
        Select Case parts("id")
            Case "buttononline"
                Dim licenseid As String = parts("licenseid")
                Dim password As String = parts("password")
                ' The old credentials are optional and only matter for upgrade licenses; they
                ' default to empty strings so they can always be passed to the register call.
                Dim licenseidold As String = parts("licenseidold")
                If licenseidold Is Nothing Then
                    licenseidold = ""
                End If
                Dim passwordold As String = parts("passold")
                If passwordold Is Nothing Then
                    passwordold = ""
                End If

                ' Both the new license ID and the password must be non-empty; otherwise the
                ' message goes into the page's errormessage div instead of a popup.
                If ((licenseid.Length > 0) And (password.Length > 0)) Then
                    ' Registration is attempted only while the status is not already registered.
                    ' When it is registered, nothing is queued and the request falls through to
                    ' the base call.
                    If (clsRegister.GetRegistrationStatus("hs4", False, False, False) <> Enums.REGISTRATION_MODES.REG_REGISTERED) Then

                        ' license id not in the correct format
                        If Not IsNumeric(licenseid) Then
                            clsRegister.LastErrorString = "License ID is invalid"
                            Exit Select
                        End If

                        ' The status is re-read afterwards instead of relying on the returned code
                        ' alone. The code is used only to tell the upgrade case apart from other
                        ' failures.
                        Dim registerresult As Integer = clsRegister.DoRegisterInternetOld("hs4", licenseid, password, "", licenseidold, passwordold)

                        If (clsRegister.GetRegistrationStatus("hs4", False, False, False) = Enums.REGISTRATION_MODES.REG_REGISTERED) Then
                            ' On success the browser is sent to the user-info sub-page, where the
                            ' user's details are collected next.
                            pageCommands.Add("newpage", "registration?page=userinfo")
                        Else
                            ' A result of 300 gets the upgrade prompt in the errormessage div so
                            ' the user can fill in the Old License ID fields. Any other failure
                            ' pops up LastErrorString.
                            If (registerresult = 300) Then
                                divToUpdate.Add("errormessage", "You are registering an upgrade license, please enter the license ID of the license you are trying to upgrade")
                            Else
                                pageCommands.Add("popmessage", "Registration failed: " & clsRegister.LastErrorString)
                            End If
                        End If
                        Exit Select

                    End If
                Else
                    divToUpdate.Add("errormessage", "License ID or Password are not in the correct format.")
                End If
            Case "userinfo"
                ' The keys come from GF, so they match the input names UserInfoPage generates:
                ' useritem.First maps to "First Name" and so to "First_Name".
                Dim firstname As String = parts(GF(useritem.First))
                Dim lastname As String = parts(GF(useritem.Last))
                Dim company As String = parts(GF(useritem.company))
                Dim notify As String = parts("notify")
                ' The checkbox value "on" becomes "yes"; any other value, including a missing
                ' field, becomes "no".
                If notify = "on" Then
                    notify = "yes"
                Else
                    notify = "no"
                End If

                ' At least one of first name, last name or company must be filled. In Visual
                ' Basic, Nothing compares equal to "", so an absent field counts as empty.
                If ((firstname <> "") Or (lastname <> "") Or (company <> "")) Then
                    ' The argument order differs from the array order: state comes before city and
                    ' zip before country. The password is the stored registration password, and
                    ' the license ID comes from the hidden license_key field.
                    clsRegister.RegisterUserInfo("hs4", company, firstname, lastname, _
                                     parts(GF(useritem.address)), parts(GF(useritem.address2)), parts(GF(useritem.address3)), _
                                     parts(GF(useritem.email)), parts(GF(useritem.state)), parts(GF(useritem.city)), _
                                     parts(GF(useritem.zip)), parts(GF(useritem.country)), parts(GF(useritem.telephone)), _
                                     notify, clsRegister.GetRegPassword("hs4"), parts("license_key"))

                    ' The trimmed status text is matched as a code. "100" moves to the completion
                    ' sub-page, "103" and "101" get specific messages, and any other value is
                    ' shown raw in the popup.
                    Select Case clsRegister.UserInfoRegistrationStatusText.Trim
                        Case "100"
                            pageCommands.Add("newpage", "registration?page=userinfocomplete")
                        Case "103"
                            pageCommands.Add("popmessage", "Could not register user information, already registered, send an email to support@vendor.example to change your information")
                        Case "101"
                            pageCommands.Add("popmessage", "Could not register user information, missing license ID, please restart the application and re-enter your licnese information.")
                        Case Else
                            pageCommands.Add("popmessage", "Could not register user information, error code: " & clsRegister.UserInfoRegistrationStatusText)
                    End Select
                Else
                    pageCommands.Add("popmessage", "You must enter at least a name or company name!")
                End If
        End Select

        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Maps an enum value to its form input name, for example useritem.address2 gives "Address 2",
    ''' which becomes "Address_2".
    ''' </summary>
    Private Function GF(index As useritem) As String
        Return userinfodata(index).Replace(" ", "_")
    End Function

    'Return the HTML/CSS/Javascript for this page
    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
        Dim stb As New Text.StringBuilder

        Try
            reset()

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            ' An empty query string leaves parts as Nothing, which selects the initial status page
            ' below.
            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If

            stb.Append(AddTitleBar("Registration", state.UserName))
            stb.Append(clsPageBuilder.DivStart(PAGE_NAME, ""))

            ' error message area
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            If parts IsNot Nothing Then
                Select Case parts("page")
                    Case "online_license"
                        ' Online registration page
                        stb.Append(OnlineRegistrationPage)
                    Case "userinfo"
                        stb.Append(UserInfoPage(False))
                    Case "userinfocomplete"
                        stb.Append(UserInfoCompletePage())
                    Case "userinfo_emailneeded"
                        stb.Append(UserInfoPage(True))
                End Select
            Else
                stb.Append(InitialPage)
            End If


            stb.Append(clsPageBuilder.DivEnd)
            Me.AddBody(stb.ToString)
            Me.suppressDefaultFooter = True
            ' return the full page

            Return Me.BuildPage()
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Building page: " & ex.Message)
            Return "error"
        End Try
    End Function


    ''' <summary>
    ''' A static confirmation shown after the user-info code "100", with a link onward to the Device
    ''' Management page.
    ''' </summary>
    Private Function UserInfoCompletePage() As String
        Dim stb As New Text.StringBuilder

        stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 2))
        stb.Append("User Information Complete")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
        stb.Append("User information successfully registered.")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Classes.HTML_Align.CENTER))
        stb.Append(Web_UI_Util.AddLink("/DeviceUtility", "Click here to continue to the Device Management page.", Nothing, 0, 0, "", "_self"))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the user-info form posted back with id "userinfo". Both values of emailneeded produce
    ''' the same header text.
    ''' </summary>
    Private Function UserInfoPage(emailneeded As Boolean) As String
        Dim stb As New Text.StringBuilder

        stb.Append(clsPageBuilder.FormStart("onlineform", "onlineform"))
        stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 2))

        If emailneeded Then
            stb.Append("Enter User Information")
        Else
            stb.Append("Enter User Information")
        End If

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
        stb.Append("<span id=""regnote"" style=""color: Red;""><b>Note: You must register at least an email address in order to register a plugin.</b></span><br>")
        stb.Append("<span id=""regnote"" style=""color: Red;"">Note: You must register to enable your FREE lifetime technical support!</span>")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        Dim t As clsJQuery.jqTextBox
        Dim c As clsJQuery.jqCheckBox

        ' One labelled text box per userinfodata entry. Each input name uses the same
        ' space-to-underscore rule as GF, so the postback lookups find them.
        For Each it In userinfodata
            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT, False, 0, "width: 150px"))
            stb.Append(it)
            stb.Append("</td>")
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
            t = New clsJQuery.jqTextBox(it.Replace(" ", "_"), "text", "", PAGE_NAME, 40, False)
            t.editable = True
            stb.Append(t.Build)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        Next

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        stb.Append("Add to email list and be notified about updates and special offers:")
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        ' The checkbox is named "notify", which is the key postBackProc reads to decide between
        ' "yes" and "no".
        c = New clsJQuery.jqCheckBox("notify", "", PAGE_NAME)
        stb.Append(c.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        ' The button name "userinfo" is the id postBackProc dispatches on for this form.
        Dim b As New clsJQuery.jqButton("userinfo", "Submit", PAGE_NAME, True)
        stb.Append(b.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Classes.HTML_Align.CENTER))
        stb.Append(Web_UI_Util.AddLink("/DeviceUtility", "Click here to continue to the Device Management page.", Nothing, 0, 0, "", "_self"))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Classes.HTML_Align.CENTER))
        stb.Append("----")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Classes.HTML_Align.CENTER))
        stb.Append(Web_UI_Util.AddLink("http://myaccount.vendor.example/register", "Click here to register for your FREE remote access account and easily access your Casaview system from any web browser or phone.", Nothing, 0, 0, "", "_blank"))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append("</table>" & vbCrLf)

        ' The current license ID travels in a hidden field and is read back as
        ' parts("license_key") for the user-info registration call.
        stb.Append(Web_UI_Util.AddHidden("license_key", clsRegister.GetLicenseID("hs4").ToString) & vbCrLf)

        stb.Append(clsPageBuilder.FormEnd)

        Return stb.ToString

    End Function


    ''' <summary>
    ''' Builds the license form. The input names licenseid, password, licenseidold and passold are
    ''' exactly the keys read in the "buttononline" branch of postBackProc.
    ''' </summary>
    Private Function OnlineRegistrationPage() As String
        Dim stb As New Text.StringBuilder
        Dim t As clsJQuery.jqTextBox

        stb.Append(FormStart("onlineform", "onlineform", "Post"))
        stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 2))
        stb.Append("Online License Registration")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT, False, 0, "width: 150px"))
        stb.Append("License ID:")
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        t = New clsJQuery.jqTextBox("licenseid", "text", "", PAGE_NAME, 20, False)
        t.editable = True
        stb.Append(t.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT, False))
        stb.Append("Password:")
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        Dim t2 As New clsJQuery.jqTextBox("password", "text", "", PAGE_NAME, 20, False)
        t2.editable = True
        stb.Append(t2.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Classes.HTML_Align.LEFT))
        ' Old credentials are passed through unchanged; postBackProc only prompts for them after a
        ' 300 result.
        stb.Append("If you are entering an upgrade license above, and this is the first time you are registering, you must enter " & _
                   "the license ID and password of the license you are upgrading")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)


        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        stb.Append("Old License ID:")
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        Dim t3 As New clsJQuery.jqTextBox("licenseidold", "text", "", PAGE_NAME, 20, False)
        t3.editable = True
        stb.Append(t3.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        stb.Append("Old Password:")
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        Dim t4 As New clsJQuery.jqTextBox("passold", "text", "", PAGE_NAME, 20, False)
        t4.editable = True
        stb.Append(t4.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.LEFT))
        ' The button name "buttononline" is the postback id that triggers license registration.
        Dim b As New clsJQuery.jqButton("buttononline", "Submit", PAGE_NAME, True)
        stb.Append(b.Build)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 2))
        stb.Append("If you do not not have a License ID, you may purchase one or get a FREE trial license <a href='https://shop.vendor.example/collections/home-control-software' TARGET='_blank'>here.</a>")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append("</table>" & vbCrLf)
        stb.Append(clsPageBuilder.FormEnd)

        Return stb.ToString

    End Function


    ''' <summary>
    ''' Status summary shown when there is no query string. Registered installs get a thank-you or a
    ''' pending user-info message; trial and unregistered installs get error text, a status line and
    ''' the online registration link.
    ''' </summary>
    Private Function InitialPage() As String

        Dim stb As New Text.StringBuilder
        stb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "", "full_width_table"))

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tableheader", 1))
        stb.Append("Software License Registration")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        Dim trstat As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus("hs4", False, False, False)
        If trstat = Enums.REGISTRATION_MODES.REG_REGISTERED Then
            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
            ' UserInfoRegistrationStatus is a one-shot message: it is shown once and then cleared
            ' so later visits show the plain licensed text.
            If (clsRegister.UserInfoRegistrationStatus("hs4") <> "") Then
                stb.Append("<br>" + clsRegister.UserInfoRegistrationStatus("hs4") + "<br>")
                clsRegister.UserInfoRegistrationStatus("hs4") = ""
            Else
                stb.Append("This software is licensed. Thank you.")
                Global_Utils.WriteMon("System", "This software is registered")
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
            stb.Append(Web_UI_Util.AddLink("/DeviceUtility", "Click here to continue to the Device Management page.", Nothing, 0, 0, "", "_self"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        Else

            ' LastErrorString, for example the invalid license ID text set during postback, is
            ' shown, logged and then cleared, so it appears on one render only.
            If clsRegister.LastErrorString <> "" Then
                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
                stb.Append("<font color=""#FF0000"">")
                stb.Append("<b>Registration error!</b></font><br><br>")
                stb.Append(clsRegister.LastErrorString)
                Global_Utils.WriteMon("Error", "Registration error(2): " + clsRegister.LastErrorString)
                clsRegister.LastErrorString = ""
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            Dim regstat As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus("hs4", False, False, False)
            ' A trial shows the remaining days and a link to keep using the software. Any other
            ' unregistered status says the software will not operate until registered.
            If regstat = Enums.REGISTRATION_MODES.REG_TRIAL Then
                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
                stb.Append("<font color=""#FF0000"">This software is unregistered and is running as a trial with " & Convert.ToString(clsRegister.DaysLeftOnTrial("hs4")) & " day(s) left.</font>")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
                stb.Append(Web_UI_Util.AddLink("/DeviceUtility", "Click here to continue to use the software as a trial.", Nothing, 0, 0, "", "_self"))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            Else
                stb.Append(Web_UI_Util.HTML_StartRow)
                stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
                stb.Append("This software is unregistered and will not operate until you register it. Please enter your registration information below.")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Classes.HTML_Align.CENTER))
            ' Both the trial and the unregistered case end with this link, which reopens this page
            ' with page=online_license.
            stb.Append(Web_UI_Util.AddLink("/registration?page=online_license", "Click here for instant online registration.", Nothing, 0, 0, "", "_self"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If


        stb.Append("</table>" & vbCrLf)
        Return stb.ToString
    End Function

End Class

' Serves a demo page whose outer shell loads its real content through a second request and then
' keeps it live with timed postbacks. GetPage builds the shell for a plain request and hands off
' to GetPageReal when the query string carries realpage=yes. GetPageReal emits the current_time
' and updatediv elements. postBackProc rewrites those same ids, so the ids must stay in step
' across the methods.
Imports System.Text
Imports System.Web
Imports System.Threading
Imports PageBuilderAndMenu

Public Class PageTemplatePageBuilder
    Inherits clsPageBuilder
#Region "Class PageTemplatePageBuilder"
    Public Const PAGE_NAME As String = "PageTemplate"

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub
    ''' <summary>
    ''' Posted data is parsed like a query string. Only action=updatetime adds entries to
    ''' divToUpdate, and it does so before the base call.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)
        Dim value As String = parts("action")
        If value = "updatetime" Then
            Me.divToUpdate.Add("current_time", Date.Now.ToString)
            Dim page As clsJQuery.jqSpinner
            ' Matches an exact second, so a postback at 12:00:30 shows "Working...", one at
            ' 12:01:00 shows "Job Complete", and one at any other second leaves updatediv as it
            ' is.
            If Date.Now.Second = 0 Then 'update div after seconds hit 0
                page = New clsJQuery.jqSpinner("updatediv", "", "")
                divToUpdate.Add(page.DivNameGraphic, page.BuildImage())
                divToUpdate.Add(page.DivName, "Job Complete")
            ElseIf Date.Now.Second = 30 Then 'Update div after second hits 30, spins for 30 seconds
                page = New clsJQuery.jqSpinner("updatediv", "Working...", "")
                divToUpdate.Add(page.DivNameGraphic, page.BuildImage())
                divToUpdate.Add(page.DivName, page.Message)
            End If
        End If


        Return MyBase.postBackProc(state, Data)

    End Function

    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
        Dim out As New Text.StringBuilder
        ' The match ignores case. This branch waits 2000 ms and then returns the bare fragment
        ' without going through BuildPage.
        If queryString.ToLower.Contains("realpage=yes") Then
            Thread.Sleep(2000)
            Return GetPageReal(state, queryString)
        End If
        reset()
        out.Append(clsPageBuilder.DivStart(PAGE_NAME, ""))
        out.Append(Me.AddTitleBar("Page Header", state.UserName, False))

        ' Refresh the page every x milliseconds
        Me.RefreshIntervalMilliSeconds = 1000


        ' The posted action string must equal the "updatetime" value that postBackProc tests.
        out.Append(Me.AddAjaxHandlerPost("action=updatetime", PAGE_NAME))


        ' The URL carries realpage=yes so that the request it makes takes the early branch of
        ' GetPage.
        Dim block As New clsJQuery.jqBlockUI("PageTemplate?realpage=yes", PAGE_NAME, "")


        out.Append(block.Build)
        out.Append(clsPageBuilder.DivEnd)
        Me.AddBody(out.ToString)
        Me.suppressDefaultFooter = True
        Return Me.BuildPage

    End Function

    Private Function GetPageReal(ByRef state As StateObject, queryString As String) As String
        Dim out As New StringBuilder
        Try

            reset()
            If queryString <> "" Then
                Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(queryString)
            End If

            out.Append(Me.AddTitleBar("Page Header", state.UserName, False))
            out.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))

            out.Append(clsPageBuilder.DivEnd)

            ' The current_time id and the updatediv spinner name are the targets that postBackProc
            ' updates.
            out.Append("<div id='current_time'>" & Date.Now.ToString & "</div>" & vbCrLf)
            Dim spin As New clsJQuery.jqSpinner("updatediv", "This is a DIV that will be updated in a few seconds", "")
            out.Append(spin.Build & vbCrLf)

            Return out.ToString

        Catch ex As Exception
            ' Any failure is logged, and the literal "error" is returned in place of the fragment.
            WriteMon("Error", "Building page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return "error"

        End Try


    End Function

#End Region

End Class

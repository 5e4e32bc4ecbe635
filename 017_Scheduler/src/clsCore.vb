Imports System.Collections
Imports System.Collections.Specialized

Imports System.Web
Imports Microsoft.Win32

Imports System.Diagnostics

Public Class ToolsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder
    Public Const PAGE_NAME As String = "tools"

    Public Sub New(ByVal pagename As String)

        MyBase.New(pagename)
        Return
    End Sub

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        'This function is called by web server when data is posted to this page
        'Return the response here.
        'Use the postback objects from clsPageBuilder to update individual controls

        Dim parts As NameValueCollection
        parts = HttpUtility.ParseQueryString(Data)

        If parts Is Nothing Then

        Else
            If parts.Item("encstring") IsNot Nothing Then
                ' The key is s1 through s9 joined in that order, so reordering or changing any
                ' piece changes every result.
                Dim results As String = EncryptData(parts.Item("encstring"), s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
                ' Both the typed text and the result are HTML-encoded, so markup in the input
                ' shows as text rather than being inserted into the page.
                Me.divToUpdate.Add("div_result", "Result:" & HttpUtility.HtmlEncode(parts.Item("encstring")) & "=" & HttpUtility.HtmlEncode(results))
            End If
        End If

        Return MyBase.postBackProc(state, Data)

    End Function
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String


        Dim stb As New System.Text.StringBuilder
        Try

            Me.reset()
            Dim parts As NameValueCollection = Nothing

            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)

                'Non-standard posts to this page:
                'If something uses this type of call:
                'document.location = '/log?action=cleardb'
                'then you can process it here

            End If

            'Add title, menus etc, standard at top of screens
            stb.Append(AddTitleBar("Development Page", state.UserName, False))

            'Start Div on Page
            stb.Append(DivStart(PAGE_NAME, ""))

            stb.Append(DivStart("errormessage", "class='errormessage'"))

            stb.Append(DivEnd)

            stb.Append("<br>Encrypt String<br>")
            stb.Append("Enter string to encrypt:<br>")


            ' The name "encstring" must match the key read in postBackProc.
            Dim tb As New clsJQuery.jqTextBox("encstring", "text", "", PAGE_NAME, 40, False)

            stb.Append(tb.Build())

            ' This id must match the "div_result" key used in postBackProc.
            stb.Append(DivStart("div_result", ""))
            stb.Append(DivEnd)

            stb.Append("<br><br>")


            'End required Div on page
            stb.Append(DivEnd)

            AddBody(stb.ToString)

            Return BuildPage()
        Catch ex As Exception
            ' Any failure while building is logged and the literal "error" is returned instead of
            ' a page.
            WriteMon("Error", "Building page: " & ex.Message, "", 0, "", 0)
            Return "error"
        End Try

    End Function

End Class

Public Class SystemDesc
    ''' <summary>
    ''' Fields default to an empty string rather than Nothing.
    ''' </summary>
    Public license As String = ""
    Public friendly_name As String = ""
    Public hslocalip As String = ""
    Public hswanip As String = ""
    Public detected_wan_ip As String = ""

End Class


Public Class Systems
    Public response As String = ""
    ''' <summary>
    ''' Starts as an empty list, so it is never Nothing unless reassigned.
    ''' </summary>
    Public systems As IList(Of SystemDesc) = New List(Of SystemDesc)()
End Class

''' <summary>
''' The HTML helpers of the sample form page (clsWebLink1): form, table and cell starts, buttons,
''' hidden fields, reading the posted form data into name/value pairs, and launching a program or
''' URL on this computer.
''' </summary>
Public Module HTMLPublic

    Private Function Enc(ByVal s As String) As String
        Return System.Web.HttpUtility.HtmlAttributeEncode(If(s, ""))
    End Function

    ''' <summary>A form posting to this page (name may be empty).</summary>
    Public Function HTML_StartForm(ByVal name As String) As String
        Dim s As String = "<form method=""post"""
        If Not String.IsNullOrEmpty(name) Then s &= " name=""" & Enc(name) & """ id=""" & Enc(name) & """"
        Return s & ">" & vbCrLf
    End Function

    ''' <summary>A table with the border, cell padding, width in percent (0 none) and cell spacing.</summary>
    Public Function HTML_StartTable(ByVal border As Integer, ByVal cellpadding As Integer, ByVal widthpercent As Integer, ByVal cellspacing As Integer) As String
        Dim s As String = "<table border=""" & border.ToString & """ cellpadding=""" & cellpadding.ToString & """ cellspacing=""" & cellspacing.ToString & """"
        If widthpercent > 0 Then s &= " width=""" & widthpercent.ToString & "%"""
        Return s & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' A table cell of a class spanning colspan columns; align 1 left, 2 centre, 3 right (0 the
    ''' default); nowrap keeps its text on one line.
    ''' </summary>
    Public Function HTML_StartCell(ByVal cls As String, ByVal colspan As Integer, ByVal align As Integer, ByVal nowrap As Boolean) As String
        Dim s As String = "<td"
        If Not String.IsNullOrEmpty(cls) Then s &= " class=""" & Enc(cls) & """"
        If colspan > 1 Then s &= " colspan=""" & colspan.ToString & """"
        Select Case align
            Case 1 : s &= " align=""left"""
            Case 2 : s &= " align=""center"""
            Case 3 : s &= " align=""right"""
        End Select
        If nowrap Then s &= " nowrap"
        Return s & ">"
    End Function

    ''' <summary>
    ''' A button posting name=value (submit), or a plain button running onclick; tooltip is shown on
    ''' hover.
    ''' </summary>
    Public Function FormButton(ByVal name As String, ByVal value As String, ByVal tooltip As String, ByVal onclick As String, ByVal cls As String, ByVal submit As Boolean) As String
        Dim s As String = "<input type=""" & If(submit, "submit", "button") & """ name=""" & Enc(name) & """ value=""" & Enc(value) & """"
        If Not String.IsNullOrEmpty(tooltip) Then s &= " title=""" & Enc(tooltip) & """"
        If Not String.IsNullOrEmpty(onclick) Then s &= " onclick=""" & Enc(onclick) & """"
        If Not String.IsNullOrEmpty(cls) Then s &= " class=""" & Enc(cls) & """"
        Return s & ">"
    End Function

    Public Function AddHidden(ByVal name As String, ByVal value As String) As String
        Return "<input type=""hidden"" name=""" & Enc(name) & """ value=""" & Enc(value) & """>" & vbCrLf
    End Function

    ''' <summary>Splits posted form data (name=value&amp;…, URL encoded) into pairs; count is their number.</summary>
    Public Sub GetFormData(ByVal data As String, ByRef count As Long, ByRef pairs() As Pair)
        Dim l As New List(Of Pair)
        For Each item As String In If(data, "").Split("&"c)
            If item = "" Then Continue For
            Dim p As New Pair
            Dim i As Integer = item.IndexOf("="c)
            If i < 0 Then
                p.Name = System.Web.HttpUtility.UrlDecode(item)
                p.Value = ""
            Else
                p.Name = System.Web.HttpUtility.UrlDecode(item.Substring(0, i))
                p.Value = System.Web.HttpUtility.UrlDecode(item.Substring(i + 1))
            End If
            l.Add(p)
        Next
        pairs = l.ToArray
        count = l.Count
    End Sub

    ''' <summary>Starts a program (or opens a URL) on this computer; False when it cannot be started.</summary>
    Public Function LaunchApp(ByVal app As String, ByVal params As String, ByVal folder As String) As Boolean
        Try
            Dim psi As New ProcessStartInfo(app, If(params, ""))
            psi.UseShellExecute = True
            If Not String.IsNullOrEmpty(folder) Then psi.WorkingDirectory = folder
            Process.Start(psi)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module

Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Text
Imports HomeSeer.Jui.Types
Imports Newtonsoft.Json

Namespace Global.HomeSeer.Jui.Types

    ''' <summary>
    ''' The kinds of plug-in pages the web pages build and send back (settings pages and device
    ''' configuration pages).
    ''' </summary>
    Public Enum EPageType
        Settings = 0
        DeviceConfig = 1
    End Enum

End Namespace

Namespace Global.HomeSeer.Jui.Views

    ''' <summary>
    ''' One view (input) of a plug-in page: its id, caption, the view type number that the web
    ''' page posts with a change, and its value. A view may hold views of its own.
    ''' </summary>
    <Serializable()>
    Public Class JuiView
        <JsonProperty("id")> Public Property Id As String = ""
        <JsonProperty("name")> Public Property Name As String = ""
        <JsonProperty("type")> Public Property Type As Integer
        <JsonProperty("value")> Public Property Value As String = ""
        <JsonProperty("views")> Public Property Views As New List(Of JuiView)

        Public Sub New()
        End Sub

        Public Sub New(id As String, type As Integer, value As String)
            Me.Id = If(id, "")
            Me.Type = type
            Me.Value = If(value, "")
        End Sub

        Friend Sub AppendHtml(sb As StringBuilder, indent As Integer)
            Dim pad As New String(" "c, indent * 2)
            Dim id = WebUtility.HtmlEncode(Me.Id)
            If Views IsNot Nothing AndAlso Views.Count > 0 Then
                sb.Append(pad).Append("<fieldset id='").Append(id).Append("' class='jui-view'>").AppendLine()
                If Name <> "" Then sb.Append(pad).Append("  <legend>").Append(WebUtility.HtmlEncode(Name)).Append("</legend>").AppendLine()
                For Each v In Views
                    v.AppendHtml(sb, indent + 1)
                Next
                sb.Append(pad).Append("</fieldset>").AppendLine()
                Return
            End If
            sb.Append(pad).Append("<div class='form-group jui-view'>").AppendLine()
            If Name <> "" Then sb.Append(pad).Append("  <label for='").Append(id).Append("'>").Append(WebUtility.HtmlEncode(Name)).Append("</label>").AppendLine()
            sb.Append(pad).Append("  <input type='text' class='form-control jui-input' id='").Append(id) _
              .Append("' jui-type='").Append(Type.ToString()) _
              .Append("' value='").Append(WebUtility.HtmlEncode(If(Value, ""))).Append("'>").AppendLine()
            sb.Append(pad).Append("</div>").AppendLine()
        End Sub
    End Class

    ''' <summary>
    ''' A plug-in page (settings or device configuration) as page JSON: the plug-in sends it, the
    ''' web page shows it (ToHtml), and the changes a user makes go back to the plug-in as a page
    ''' that holds just the changed views (AddViewDelta, ToJsonString).
    ''' </summary>
    <Serializable()>
    Public Class Page
        <JsonProperty("id")> Public Property Id As String = ""
        <JsonProperty("name")> Public Property Name As String = ""
        <JsonProperty("type")> Public Property Type As EPageType = EPageType.Settings
        <JsonProperty("views")> Public Property Views As New List(Of JuiView)

        Public Sub New()
        End Sub

        Private Sub New(id As String, name As String, type As EPageType)
            Me.Id = If(id, "")
            Me.Name = If(name, "")
            Me.Type = type
        End Sub

        ''' <summary>
        ''' Records a changed view: its id, the type number the web page gave it and the new value.
        ''' A second change to the same view replaces the first.
        ''' </summary>
        Public Sub AddViewDelta(id As String, type As Integer, value As Object)
            Dim text As String = If(value Is Nothing, "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Dim existing = Views.FirstOrDefault(Function(v) v.Id = id)
            If existing IsNot Nothing Then
                existing.Type = type
                existing.Value = text
            Else
                Views.Add(New JuiView(id, type, text))
            End If
        End Sub

        Public Function ToJsonString() As String
            Return JsonConvert.SerializeObject(Me)
        End Function

        Public Shared Function FromJsonString(json As String) As Page
            If String.IsNullOrWhiteSpace(json) Then Throw New ArgumentNullException(NameOf(json), "The page JSON is empty")
            Dim p = JsonConvert.DeserializeObject(Of Page)(json)
            If p Is Nothing Then Throw New FormatException("The page JSON holds no page")
            If p.Views Is Nothing Then p.Views = New List(Of JuiView)
            Return p
        End Function

        ''' <summary>The page as HTML, indented by the given number of levels.</summary>
        Public Function ToHtml(Optional indent As Integer = 0) As String
            Dim sb As New StringBuilder
            Dim pad As New String(" "c, indent * 2)
            sb.Append(pad).Append("<div class='jui-page' id='").Append(WebUtility.HtmlEncode(Id)).Append("'>").AppendLine()
            If Name <> "" Then sb.Append(pad).Append("  <h5>").Append(WebUtility.HtmlEncode(Name)).Append("</h5>").AppendLine()
            For Each v In Views
                v.AppendHtml(sb, indent + 1)
            Next
            sb.Append(pad).Append("</div>").AppendLine()
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Makes empty pages of each kind.
        ''' </summary>
        Public NotInheritable Class Factory
            Private Sub New()
            End Sub

            Public Shared Function CreateSettingPage(id As String, name As String) As Page
                Return New Page(id, name, EPageType.Settings)
            End Function

            Public Shared Function CreateDeviceConfigPage(id As String, name As String) As Page
                Return New Page(id, name, EPageType.DeviceConfig)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The settings pages of a plug-in, by page id.
    ''' </summary>
    <Serializable()>
    Public Class SettingsCollection
        Private ReadOnly _pages As New List(Of Page)

        Public Function ContainsPageId(pageId As String) As Boolean
            Return _pages.Any(Function(p) p.Id = pageId)
        End Function

        Public Sub Add(page As Page)
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
            If ContainsPageId(page.Id) Then Throw New ArgumentException($"A page with the id {page.Id} is already in the collection", NameOf(page))
            _pages.Add(page)
        End Sub

        Default Public ReadOnly Property Item(pageId As String) As Page
            Get
                Dim p = _pages.FirstOrDefault(Function(x) x.Id = pageId)
                If p Is Nothing Then Throw New KeyNotFoundException($"No page with the id {pageId}")
                Return p
            End Get
        End Property

        Public Function ToJsonString() As String
            Return JsonConvert.SerializeObject(_pages)
        End Function
    End Class

End Namespace

Namespace Global.HomeSeer.Jui
End Namespace

Namespace Global.HomeSeer.Web
End Namespace

Namespace Global.HomeSeer.Web.Internal
End Namespace

Namespace Global.HomeSeer.Public
End Namespace

Namespace Global.HomeSeer.ExtensionMethods
End Namespace

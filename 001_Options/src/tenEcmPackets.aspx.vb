' On each load, the page takes the host application from the request's Context items and looks up
' the plug-in by its name. It then either shows a not-running message or renders the plug-in's
' counters as a two-column HTML table. The page sends a Refresh header only when a positive rate
' is configured.
Imports Scheduler

''' <summary>
''' The packet statistics of the plug-in (its PacketStats counters), shown as a table; the page
''' reloads itself at the chart refresh rate.
''' </summary>
Partial Public Class tenEcmPackets
    Inherits System.Web.UI.Page

    Protected WithEvents litStats As Global.System.Web.UI.WebControls.Literal

    Friend hs As Scheduler.hsapplication
    Friend thePlugin As HSPI_TENHSECM12XX.HSPI

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Labels are matched to the counters by position, so names(i) describes stats(i).
        Dim names() As String = {"Total packets", "Current queue size", "Maximum queue size", "Packets accepted", "Dropped packets", "ECM 1 packets", "ECM 2 packets", "ECM 3 packets", "Bad packets", "Last bad ECM number"}
        Dim sb As New System.Text.StringBuilder

        hs = CType(Context.Items("Content"), hsapplication)
        thePlugin = CType(hs.Plugin("tenHsEcm12xx"), HSPI_TENHSECM12XX.HSPI)
        ' A missing plug-in exits before any header is added, so this message page never reloads
        ' itself.
        If thePlugin Is Nothing Then
            litStats.Text = "<p>The plug-in tenHsEcm12xx is not running.</p>"
            Exit Sub
        End If

        Dim rfsh As Integer = 0
        ' A missing or non-numeric setting leaves rfsh at 0, so no Refresh header is sent; "30"
        ' reloads every 30 seconds.
        Integer.TryParse(thePlugin.GetSetting("General", "ChartRefreshRate"), rfsh)
        If rfsh > 0 Then Response.AddHeader("Refresh", rfsh.ToString)
        Response.AddHeader("CACHE-CONTROL", "NO-CACHE")

        Dim stats() As Long = thePlugin.PacketStats
        sb.Append("<table border=""1"" cellpadding=""3"">")
        ' The loop stops at the shorter of the two arrays: with 8 counters only the first 8 names
        ' appear, and counters beyond the 10 names are not shown.
        For i As Integer = 0 To Math.Min(names.Length, stats.Length) - 1
            ' Each value cell gets the id "stat" plus its index, for example stat4 for dropped
            ' packets.
            sb.Append("<tr><td>").Append(names(i)).Append("</td><td id=""stat").Append(i.ToString).Append(""">").Append(stats(i).ToString).Append("</td></tr>")
        Next
        sb.Append("</table>")
        litStats.Text = sb.ToString
    End Sub

End Class

Imports HomeSeerAPI
Imports Scheduler.Classes

''' <summary>
''' The modal dialog that frmMain opens at start: the server's address (the IpAddr setting), a
''' connection through frmMain.OpenHsConnection, then the server's device list into G.colDevices
''' and the main window's Location2 and event lists. G.HsConnected tells frmMain whether to go on;
''' Exit (or closing the dialog) leaves it False and the program ends.
''' </summary>
Public Class frmConnect

    Private Sub frmConnect_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtHost.Text = My.Settings.IpAddr
        lblStatus.Text = ""
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Connects to the server at the given address and reads its lists. The dialog stays open with
    ''' the reason when either fails, so another address can be tried.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Dim ip As String = txtHost.Text.Trim
        If ip = "" Then
            lblStatus.Text = "Enter the address of the server."
            Exit Sub
        End If

        btnConnect.Enabled = False
        lblStatus.Text = "Connecting to " & ip & " ..."
        lblStatus.Refresh()

        Dim host As IHSApplication = G.mf.OpenHsConnection(ip)
        If host Is Nothing Then
            lblStatus.Text = "Could not connect to " & ip & "."
            btnConnect.Enabled = True
            Exit Sub
        End If

        Dim count As Integer
        Try
            count = LoadFromServer(host)
        Catch ex As Exception
            G.mf.Log("Reading the device list failed: " & ex.Message)
            lblStatus.Text = "Connected, but the device list could not be read: " & ex.Message
            ' The connection is dropped (client_Disconnected clears it) before another try.
            If G.mf.client IsNot Nothing Then G.mf.client.Dispose()
            btnConnect.Enabled = True
            Exit Sub
        End Try

        My.Settings.IpAddr = ip
        My.Settings.Save()
        G.mf.lblIpAddress.Text = ip
        G.mf.lblMessages.Text = "Connected, " & count.ToString & " devices"
        G.HsConnected = True
        G.mf.Log("Connected to " & ip & ", " & count.ToString & " devices")

        ' The first Location2 is selected, which fills Location and Name and shows the first
        ' device (frmMain's combo chain).
        If G.mf.cboLocation2.Items.Count > 0 Then
            Try
                G.mf.cboLocation2.SelectedIndex = 0
            Catch ex As Exception
                G.mf.Log("Showing the first device failed: " & ex.Message)
            End Try
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Makes host the program's connection (Util.hs) and fills G.colDevices from the server's
    ''' device list, the main window's Location2 list (each Location2 once, sorted) and its event
    ''' list (event names, sorted; the saved SelectedEvent is selected again). Returns the number of
    ''' devices.
    ''' </summary>
    Friend Function LoadFromServer(ByVal host As IHSApplication) As Integer
        Util.hs = host
        G.colDevices.Clear()

        Dim en As Object = host.GetDeviceEnumerator
        Do While Not en.Finished
            Dim dv As DeviceClass = en.GetNext
            If dv Is Nothing Then Continue Do

            Dim fields(7) As String
            fields(0) = If(dv.Location(host), "").Trim
            fields(1) = If(dv.Location2(host), "").Trim
            fields(2) = If(dv.Name(host), "").Trim
            fields(3) = dv.Ref(host).ToString
            fields(4) = If(dv.Address(host), "")
            fields(5) = If(dv.Code(host), "")
            fields(6) = If(dv.Device_Type_String(host), "")
            fields(7) = If(dv.Interface(host), "")

            ' The key is the full name that the main window looks devices up by. Two devices with
            ' the same full name keep both entries; the second one's key carries its ref.
            Dim key As String = (fields(1) & " " & fields(0) & " " & fields(2)).Trim
            If G.colDevices.ContainsKey(key) Then key &= " (" & fields(3) & ")"
            G.colDevices(key) = fields
        Loop

        Dim locations As New List(Of String)
        For Each d As KeyValuePair(Of String, String()) In G.colDevices
            If Not locations.Contains(d.Value(1)) Then locations.Add(d.Value(1))
        Next
        locations.Sort(StringComparer.CurrentCultureIgnoreCase)
        G.mf.cboLocation2.Items.Clear()
        G.mf.cboLocation2.Items.AddRange(locations.ToArray)

        Dim events As New List(Of String)
        Dim all() As strEventData = host.Event_Info_All
        If all IsNot Nothing Then
            For Each ed As strEventData In all
                If Not String.IsNullOrEmpty(ed.Event_Name) AndAlso Not events.Contains(ed.Event_Name) Then events.Add(ed.Event_Name)
            Next
        End If
        events.Sort(StringComparer.CurrentCultureIgnoreCase)
        G.mf.cboEvents.Items.Clear()
        G.mf.cboEvents.Items.AddRange(events.ToArray)
        If events.Count > 0 Then
            Dim i As Integer = events.IndexOf(My.Settings.SelectedEvent)
            G.mf.cboEvents.SelectedIndex = If(i < 0, 0, i)
        End If

        Return G.colDevices.Count
    End Function

End Class

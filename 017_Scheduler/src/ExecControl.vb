''' <summary>
''' Carries out device controls (CAPIControl) for the event device action, the device pages and
''' voice commands: each control goes to Global_Utils.CAPIControlHandler, which sets the device's
''' string and value and so triggers what a value change triggers.
''' </summary>
Friend NotInheritable Class Exec

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Controls is one CAPIControl or a list of them; with LogIt each control is logged. False when
    ''' any control failed.
    ''' </summary>
    Friend Shared Function ControlDevice(ByVal Controls As Object, ByVal LogIt As Boolean) As Boolean
        If Controls Is Nothing Then Return False
        Dim list As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        Dim one As HomeSeerAPI.CAPI.CAPIControl = TryCast(Controls, HomeSeerAPI.CAPI.CAPIControl)
        If one IsNot Nothing Then
            list.Add(one)
        ElseIf TypeOf Controls Is IEnumerable Then
            For Each o As Object In CType(Controls, IEnumerable)
                Dim cc As HomeSeerAPI.CAPI.CAPIControl = TryCast(o, HomeSeerAPI.CAPI.CAPIControl)
                If cc IsNot Nothing Then list.Add(cc)
            Next
        End If
        Dim ok As Boolean = list.Count > 0
        For Each cc As HomeSeerAPI.CAPI.CAPIControl In list
            If LogIt Then WriteMon("Device Control", "Device: " & DeviceName(cc.Ref) & " to " & If(cc.Label, "") & " (" & cc.ControlValue.ToString & ")")
            If CAPIControlHandler(cc) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then ok = False
        Next
        Return ok
    End Function

End Class

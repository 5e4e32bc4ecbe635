' Extension helpers that read a device's legacy value/status pairs and convert between those pairs
' and the plugin SDK's status controls. The count and test helpers on DeviceClass read VSPairs and
' treat a missing collection as zero or False. HasControls relies on GetStatusControlCollection to
' count the pairs it can convert. GetLegacyVsPairs first tries to decode a stored base64 blob.
' When the blob is blank or fails to decode, it rebuilds the pairs from the item's status controls
' with ToLegacyVsPairs and then adds the status-only pairs taken from its status graphics.
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports HomeSeerUtil.Devices
Imports HomeSeerUtil.Devices.Util
Imports HomeSeerUtil.Util

Namespace Util.Devices
''' <summary>
''' Reads and builds legacy value/status pairs and modern status controls.
''' </summary>
Public Module Controls
    <Runtime.CompilerServices.Extension> Friend Function HasLegacyControlPairs(dv As DeviceClass) As Boolean
        Dim vs = dv.VSPairs
        ' Only control pairs are counted, and a device without VSPairs reports False.
        Return If(vs?.CountControl, 0) > 0
    End Function

    <Runtime.CompilerServices.Extension> Friend Function HasControls(dv As DeviceClass) As Boolean
        ' The full converted list is built just to be counted, so every pair that is not
        ' status-only counts.
        Return GetStatusControlCollection(dv).Count > 0
    End Function

    <Runtime.CompilerServices.Extension> Friend Function GetStatusControlCollection(dv As DeviceClass) As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
        Dim vs = dv.VSPairs
        Dim pairs = vs?.GetAllPairs()
        ' A device with no VSPairs yields an empty list, never Nothing.
        If pairs Is Nothing Then Return New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
        Dim sc As New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
        For Each pair In pairs
            ' Pure status pairs are skipped and any other ControlStatus value is converted, so a
            ' device with only status pairs yields an empty list.
            If pair.ControlStatus = ePairStatusControl.Status Then Continue For
            sc.Add(pair.ToStatusControl)
        Next
        Return sc
    End Function

    <Obsolete("This uses the CoreDeviceItem which has yet to be tested")>
    <Runtime.CompilerServices.Extension> Friend Function GetLegacyVsPairs(cdi As CoreDeviceItem) As clsVSPairs
        Try
            ' A non-blank blob wins outright. If decoding throws, the warning is logged and the
            ' code falls through to rebuild the pairs from the status controls.
            If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVsPairBlob) Then
                Return DataEncoding.FromBase64String(Of clsVSPairs)(cdi.LegacyClsVsPairBlob)
            End If
        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", $"Error while converting StatusControls to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
        End Try

        ' The status-only pairs from the status graphics are merged into this base set one at a
        ' time below.
        Dim vsPairs = cdi.StatusControls?.ToLegacyVsPairs()
        Dim statusOnly = cdi.StatusGraphics?.ToStatusOnlyVsPairs
        If If(statusOnly?.Count, 0) <= 0 Then Return vsPairs
        ' Each status-only pair is added on its own, so one bad pair is logged and skipped without
        ' losing the others.
        For Each vsPair In statusOnly
            Try
                vsPairs.SetValue(vsPair)
            Catch ex As Exception
                WriteMon(ELogType.Warning, "HomeSeer", $"Error while adding status only StatusControl - {vsPair.Status} ({vsPair.Value}) - to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
            End Try
        Next
        Return vsPairs
    End Function

    <Runtime.CompilerServices.Extension> Friend Function ToLegacyVsPairs(controlCollection As StatusControlCollection) As clsVSPairs
        Dim vsPairs As New clsVSPairs
        ' This is all or nothing: any failure drops the pairs added so far and returns an empty
        ' clsVSPairs.
        If controlCollection?.Count <= 0 Then Return vsPairs
        Try
            For Each control In controlCollection.Values
                vsPairs.SetValue(control.ToLegacyVsPair)
            Next
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting StatusControlCollection to clsVSPair - {ex.Message}")
            Return New clsVSPairs
        End Try
        Return vsPairs
    End Function

    <Runtime.CompilerServices.Extension> Friend Function GetVsPairCount(dv As DeviceClass) As Integer
        Dim vs = dv.VSPairs
        ' A device with no VSPairs counts as 0.
        Return If(vs?.Count, 0)
    End Function

    <Runtime.CompilerServices.Extension> Friend Function GetStatusOnlyVsPairCount(dv As DeviceClass) As Integer
        Dim vs = dv.VSPairs
        ' Only status-only pairs are counted, and a device whose VSPairs is Nothing gives 0.
        Return If(vs?.CountStatusOnly, 0)
    End Function
End Module
End Namespace

Imports System.Collections.Generic
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerUtil.Devices
Imports HomeSeerUtil.Devices.Util
Imports HomeSeerUtil.Util
Imports Scheduler.Classes

' The core's side of the plug-in SDK device view: the counterparts of Util/Devices/Controls.vb for
' status graphics and for telling devices from features.

Namespace Global.Scheduler.Util.Devices

    ''' <summary>
    ''' Reads and builds legacy value/graphic pairs and modern status graphics.
    ''' </summary>
    Public Module Graphics

        ''' <summary>
        ''' The device's graphic pairs as status graphics. A graphic takes its label from the
        ''' status-only value/status pair of its value, where there is one. A device with no graphic
        ''' pairs yields an empty list, never Nothing.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Friend Function GetStatusGraphicCollection(dv As DeviceClass) As List(Of StatusGraphic)
            Dim sg As New List(Of StatusGraphic)
            Dim vg = dv.VGPairs
            Dim pairs = vg?.GetAllPairs()
            If pairs Is Nothing Then Return sg
            Dim vs = dv.VSPairs
            For Each pair In pairs
                If pair Is Nothing Then Continue For
                Dim graphic = HomeSeerUtil.Devices.Util.Graphics.ToStatusGraphic(pair)
                Try
                    Dim labelPair = vs?.GetPairByValue(graphic.Value, ePairStatusControl.Status)
                    If labelPair IsNot Nothing Then graphic.Label = If(labelPair.Status, "")
                Catch ex As Exception
                    ' A graphic whose label cannot be read keeps an empty label.
                End Try
                sg.Add(graphic)
            Next
            Return sg
        End Function

        ''' <summary>
        ''' The legacy graphic pairs of a core device item: the stored blob where there is one,
        ''' otherwise built from its status graphics.
        ''' </summary>
        <Runtime.CompilerServices.Extension> Friend Function GetLegacyVgPairs(cdi As CoreDeviceItem) As clsVGPairs
            Try
                If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVgPairBlob) Then
                    Return DataEncoding.FromBase64String(Of clsVGPairs)(cdi.LegacyClsVgPairBlob)
                End If
            Catch ex As Exception
                WriteMon(ELogType.Warning, "BravoBex", $"Error while converting StatusGraphics to clsVGPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
            End Try

            Dim vgPairs As New clsVGPairs
            If cdi.StatusGraphics Is Nothing OrElse cdi.StatusGraphics.Count <= 0 Then Return vgPairs
            ' Each graphic is added on its own, so one bad graphic is logged and skipped.
            For Each graphic In cdi.StatusGraphics.Values
                Try
                    vgPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(graphic))
                Catch ex As Exception
                    WriteMon(ELogType.Warning, "BravoBex", $"Error while adding StatusGraphic - {graphic.Graphic} ({graphic.Value}) - to clsVGPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
                End Try
            Next
            Return vgPairs
        End Function
    End Module

    ''' <summary>
    ''' Tells a device (root or standalone) from a feature (a child record).
    ''' </summary>
    Public Module Identification

        <Runtime.CompilerServices.Extension> Friend Function IsFeature(dv As DeviceClass) As Boolean
            If dv Is Nothing Then Return False
            Return dv.HSRelationshipRaw = Enums.eRelationship.Child
        End Function

        <Runtime.CompilerServices.Extension> Friend Function IsDevice(dv As DeviceClass) As Boolean
            If dv Is Nothing Then Return False
            Return Not IsFeature(dv)
        End Function
    End Module

End Namespace

Namespace Global.Scheduler

    ''' <summary>
    ''' The section reader that the controller's GetIniSection uses (the INI class itself comes
    ''' from the watchdog part, linked into the core).
    ''' </summary>
    Partial Public Class CiniFile

        ''' <summary>
        ''' The settings of a section by key (original key text), each value as GetFile reads it
        ''' (trimmed, surrounding quotes removed). An unknown section gives an empty dictionary.
        ''' </summary>
        Public Function GetSectionDict(ByVal sectionName As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If sectionName Is Nothing Then Return result
            For Each entry As String In GetSection(sectionName)
                If entry Is Nothing Then Continue For
                Dim eq As Integer = entry.IndexOf("="c)
                If eq < 0 Then Continue For
                Dim key As String = entry.Substring(0, eq).Trim
                If key = "" OrElse result.ContainsKey(key) Then Continue For
                result.Add(key, GetFile(sectionName, key))
            Next
            Return result
        End Function
    End Class

End Namespace

Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' The feature order of a device as a plug-in reads and sets it through the API (hsapplication):
''' a feature without a display priority after one with priority 1, and a new order given as the
''' device's associated devices.
''' </summary>
Public Class PluginApiMendTests

    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

    Private Shared Function DeviceWithFeatures(ByVal name As String, ByVal priorities() As Integer) As DeviceClass()
        Dim root As DeviceClass = EngineHarness.AddDevice(name)
        root.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Parent_Root
        Dim all As New List(Of DeviceClass) From {root}
        For i As Integer = 0 To priorities.Length - 1
            Dim f As DeviceClass = EngineHarness.AddDevice(name & " feature " & (i + 1).ToString)
            f.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child
            f.HSAssociatedDevice_Add(root.HSRef)
            f.DisplayIndex = priorities(i)
            root.HSAssociatedDevice_Add(f.HSRef)
            all.Add(f)
        Next
        Return all.ToArray
    End Function

    <Fact>
    Public Sub AFeatureWithoutPriorityAfterOneWithPriorityOneIsListedAfterIt()
        Dim d = DeviceWithFeatures("Api thermostat", {1, 0})
        Dim hs As New hsapplication
        Dim dev As HsDevice = hs.GetDeviceWithFeaturesByRef(d(0).HSRef)
        Assert.Equal({d(1).HSRef, d(2).HSRef}, dev.FeatureDisplayPriority.ToArray)
        Assert.Equal({d(1).HSRef, d(2).HSRef}, CType(hs.GetPropertyByRef(d(0).HSRef, EProperty.DisplayIndex), List(Of Integer)).ToArray)
    End Sub

    <Fact>
    Public Sub ANewFeatureOrderGivenAsAssociatedDevicesIsKept()
        Dim d = DeviceWithFeatures("Api sensor", {1, 2})
        Dim hs As New hsapplication
        hs.UpdateDeviceByRef(d(0).HSRef, New Dictionary(Of EProperty, Object) From {{EProperty.AssociatedDevices, New List(Of Integer) From {d(2).HSRef, d(1).HSRef}}})
        Assert.Equal({d(2).HSRef, d(1).HSRef}, hs.GetDeviceWithFeaturesByRef(d(0).HSRef).FeatureDisplayPriority.ToArray)
    End Sub

End Class

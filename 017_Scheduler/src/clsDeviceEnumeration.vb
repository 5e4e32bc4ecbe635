Imports Scheduler.Classes

''' <summary>
''' Walks the device list (DV_Request(DeviceList_Request.Get_Enumerator)). LoadIt takes a copy of
''' the list at that moment, so devices added or removed while a caller walks it do not disturb the
''' walk; CountChanged tells the caller that the list has changed since. With filterByUser set,
''' only the devices that user may see are taken (CheckUserHasAccess on the device's user access).
''' Handed to plug-ins and remote clients through GetDeviceEnumerator, hence MarshalByRefObject.
''' </summary>
Public Class clsDeviceEnumeration
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The user whose devices are taken when filterByUser is set.
    ''' </summary>
    Public user As String = ""
    Public filterByUser As Boolean = False

    ''' <summary>
    ''' The devices taken by LoadIt, in the order of the device list; Nothing before LoadIt.
    ''' </summary>
    Public LocalCopy As List(Of DeviceClass)

    Private mIndex As Integer = 0
    Private mCountAtLoad As Integer = 0

    ''' <summary>
    ''' Takes the copy of the device list and starts the walk at its first device.
    ''' </summary>
    Public Sub LoadIt()
        Dim lst As New List(Of DeviceClass)
        SyncLock DeviceListSync.SyncRoot
            mCountAtLoad = DeviceListSync.Count
            For Each o As Object In DeviceListSync.Values
                Dim dv As DeviceClass = TryCast(o, DeviceClass)
                If dv Is Nothing Then Continue For
                If filterByUser Then
                    If Not CheckUserHasAccess(user, dv.HSUserAccess) Then Continue For
                End If
                lst.Add(dv)
            Next
        End SyncLock
        LocalCopy = lst
        mIndex = 0
    End Sub

    ''' <summary>
    ''' True when every device has been handed out by GetNext (or LoadIt was not called).
    ''' </summary>
    Public ReadOnly Property Finished() As Boolean
        Get
            If LocalCopy Is Nothing Then Return True
            Return mIndex >= LocalCopy.Count
        End Get
    End Property

    ''' <summary>
    ''' The next device of the walk, Nothing once Finished.
    ''' </summary>
    Public Function GetNext() As DeviceClass
        If Finished Then Return Nothing
        Dim dv As DeviceClass = LocalCopy(mIndex)
        mIndex += 1
        Return dv
    End Function

    ''' <summary>
    ''' True when devices were added to or removed from the device list since LoadIt.
    ''' </summary>
    Public ReadOnly Property CountChanged() As Boolean
        Get
            Return DeviceListSync.Count <> mCountAtLoad
        End Get
    End Property

End Class

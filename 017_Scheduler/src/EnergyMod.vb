Imports HomeSeerAPI

Namespace EnergyMod

    ''' <summary>
    ''' The kind of a row in the energy database's [Energy] table (column EnergyType): a producing
    ''' or consuming device (same numbers as EnergyAPIModule.enumEnergyDevice) or the parent entry
    ''' that groups a device's children.
    ''' </summary>
    Public Enum enumEnergyType
        PRODUCER = 0
        CONSUMER = 1
        PARENT = 2
    End Enum

    ''' <summary>
    ''' The energy record of one device (Global_Vars2.EnergyList, key "K" &amp; dvRef, and a row of
    ''' the energy database): what the device is and where it is, its readings (kept in the energy
    ''' database through Global_Vars2.HSDBEnergy) and the calculators defined on it.
    ''' </summary>
    <Serializable()>
    Public Class Energy

        Public dvRef As Integer
        Public Name As String = ""
        Public Location As String = ""
        Public Location2 As String = ""
        Public DateAdded As Date
        Public EnergyType As EnergyAPIModule.enumEnergyDevice = EnergyAPIModule.enumEnergyDevice.Consumer

        Private ReadOnly mvarCalculators As New List(Of EnergyAPIModule.EnergyCalcData)

        ''' <summary>
        ''' Stores one reading of this device; False when it cannot be stored.
        ''' </summary>
        Public Function AddData(ByVal Data As EnergyAPIModule.EnergyData) As Boolean
            If Data Is Nothing Then Return False
            Return AddDataArray(New EnergyAPIModule.EnergyData() {Data})
        End Function

        ''' <summary>
        ''' Stores readings of this device in one go; False when they cannot be stored.
        ''' </summary>
        Public Function AddDataArray(ByVal colData() As EnergyAPIModule.EnergyData) As Boolean
            If colData Is Nothing Then Return False
            If HSDBEnergy Is Nothing Then Return False
            Dim l As New List(Of EnergyAPIModule.EnergyData)
            For Each d As EnergyAPIModule.EnergyData In colData
                If d Is Nothing Then Continue For
                d.dvRef = dvRef
                d.Device = EnergyType
                l.Add(d)
            Next
            Return HSDBEnergy.AddDataRecords(l)
        End Function

        ''' <summary>
        ''' Deletes this device's readings that start before dteStart. 0 on success, -1 on failure
        ''' (as the energy database reports it).
        ''' </summary>
        Public Function RemoveData(ByVal dteStart As Date) As Integer
            If HSDBEnergy Is Nothing Then Return -1
            Return HSDBEnergy.DeleteEnergyDetail(dteStart, dvRef)
        End Function

        ''' <summary>
        ''' This device's readings that lie between dteStart and dteEnd.
        ''' </summary>
        Public Function GetData(ByVal dteStart As Date, ByVal dteEnd As Date) As List(Of EnergyAPIModule.EnergyData)
            Return GetArchiveData(dteStart, dteEnd, "")
        End Function

        ''' <summary>
        ''' The readings between dteStart and dteEnd of the devices in dvRefs (comma separated), or of
        ''' this device when dvRefs is empty.
        ''' </summary>
        Public Function GetArchiveData(ByVal dteStart As Date, ByVal dteEnd As Date, ByVal dvRefs As String) As List(Of EnergyAPIModule.EnergyData)
            If HSDBEnergy Is Nothing Then Return New List(Of EnergyAPIModule.EnergyData)
            Dim refs As String = If(String.IsNullOrEmpty(dvRefs), dvRef.ToString, dvRefs)
            Return HSDBEnergy.GetEnergyDataMatch_byDevice_Date(refs, dteStart, dteEnd)
        End Function

        ''' <summary>
        ''' Defines (or redefines, by name) a calculator on this device: the energy over Range,
        ''' ending StartBack ago, with EvenDay counting whole days. "" on success, else the reason.
        ''' </summary>
        Public Function AddCalculator(ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan, ByVal EvenDay As Boolean) As String
            If String.IsNullOrEmpty(Name) OrElse Name.Trim = "" Then Return "Error, a calculator needs a name"
            Dim c As New EnergyAPIModule.EnergyCalcData
            c.dvRef = dvRef
            c.Name = Name.Trim
            c.Range = Range
            c.StartBack = StartBack
            c.EvenDay = EvenDay
            SyncLock mvarCalculators
                mvarCalculators.RemoveAll(Function(x) String.Equals(x.Name, c.Name, StringComparison.OrdinalIgnoreCase))
                mvarCalculators.Add(c)
            End SyncLock
            Return ""
        End Function

        ''' <summary>
        ''' The calculator with this name (case ignored), Nothing when there is none.
        ''' </summary>
        Public Function GetCalcByName(ByVal Name As String) As EnergyAPIModule.EnergyCalcData
            If Name Is Nothing Then Return Nothing
            SyncLock mvarCalculators
                Return mvarCalculators.Find(Function(x) String.Equals(x.Name, Name.Trim, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        ''' <summary>
        ''' The calculator at this position (0 to CalcCount - 1, in the order they were defined),
        ''' Nothing when there is none.
        ''' </summary>
        Public Function GetCalcByIndex(ByVal Index As Integer) As EnergyAPIModule.EnergyCalcData
            SyncLock mvarCalculators
                If Index < 0 OrElse Index >= mvarCalculators.Count Then Return Nothing
                Return mvarCalculators(Index)
            End SyncLock
        End Function

        ''' <summary>
        ''' The number of calculators defined on this device.
        ''' </summary>
        Public ReadOnly Property CalcCount() As Integer
            Get
                SyncLock mvarCalculators
                    Return mvarCalculators.Count
                End SyncLock
            End Get
        End Property

    End Class

End Namespace

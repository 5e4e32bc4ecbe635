Namespace Global.HomeSeerAPI

    ''' <summary>
    ''' The energy API types: energy records of a device, calculators over them and the graphs of
    ''' the energy pages. The records and graphs are rows of the energy database, so the members
    ''' carry its column names.
    ''' </summary>
    Partial Public Class EnergyAPIModule

        ''' <summary>
        ''' Whether an energy device makes or uses energy. A device that reports data without having
        ''' been set up counts as a consumer (1).
        ''' </summary>
        <Serializable()>
        Public Enum enumEnergyDevice
            Producer = 0
            Consumer = 1
        End Enum

        ''' <summary>
        ''' Whether an energy record is energy used (1, the direction the database compacts),
        ''' energy produced, or a usage the core calculated.
        ''' </summary>
        <Serializable()>
        Public Enum enumEnergyDirection
            Consumed = 1
            Produced = 2
            CalculatedUsage = 3
        End Enum

        ''' <summary>
        ''' The intervals of the energy graphs.
        ''' </summary>
        <Serializable()>
        Public Enum eGraphInterval
            Minute = 0
            Hour = 1
            Day = 2
            Week = 3
            Month = 4
            Quarter = 5
            Year = 6
        End Enum

        ''' <summary>
        ''' One energy record (a row of the EnergyData table).
        ''' </summary>
        <Serializable()>
        Public Class EnergyData
            Public ID As Integer
            Public dvRef As Integer
            Public Direction As enumEnergyDirection
            Public Device As enumEnergyDevice = enumEnergyDevice.Consumer
            ''' <summary>
            ''' The amount of energy (kWh) over the period from Amount_Start to Amount_End.
            ''' </summary>
            Public Amount As Double
            Public Amount_Start As Date
            Public Amount_End As Date
            ''' <summary>
            ''' The length of the period in seconds.
            ''' </summary>
            Public Duration As Integer
            Public Rate As Double
            Public UserCode As Integer

            Public Sub New()
            End Sub

            Public Sub New(ByVal Direction As enumEnergyDirection)
                Me.Direction = Direction
            End Sub
        End Class

        ''' <summary>
        ''' A named calculator of a device: the energy over Range, ending StartBack before now.
        ''' </summary>
        <Serializable()>
        Public Class EnergyCalcData
            Public dvRef As Integer
            Public Name As String = ""
            Public Range As TimeSpan
            Public StartBack As TimeSpan
            ''' <summary>
            ''' The calculator counts whole days (Energy_AddCalculatorEvenDay).
            ''' </summary>
            Public EvenDay As Boolean
            Public Amount As Double
            Public Cost As Double
        End Class

        ''' <summary>
        ''' A graph of the energy page (a row of the Graphs table).
        ''' </summary>
        <Serializable()>
        Public Class EnergyGraph
            Public ID As Integer
            Public Name As String = ""
            Public DefaultGraph As Boolean
            Public IsLocked As Boolean
            Public IsVisible As Boolean = True
            ''' <summary>
            ''' The graph shows the layers (graph data) linked to it.
            ''' </summary>
            Public MultiLayered As Boolean
            Public dvRefs As String = ""
            Public LinkedIDs As String = ""
            ''' <summary>
            ''' Further display options, comma separated.
            ''' </summary>
            Public AdditionalParameters As String = ""
            Public Type As Integer
            Public Interval As Integer
            Public StartDate As Date
            Public EndDate As Date
            Public GoBack As Integer
            Public gbInterval As Integer
            Public Timespan As Integer
            Public tsInterval As Integer
            Public FirstOf As Boolean
            Public DynamicCalc As Boolean
            Public Width As Integer
            Public Height As Integer
            Public MobileWidth As Integer
            Public MobileHeight As Integer
            Public YAxis As Integer
            ''' <summary>
            ''' When the energy page last drew the graph's image (not a database column); the page
            ''' draws it again once it is more than 15 minutes old.
            ''' </summary>
            Public DateGenerated As Date
        End Class

        ''' <summary>
        ''' The data of one graph (a row of the GraphData table): which devices, which period and
        ''' interval, and its size.
        ''' </summary>
        <Serializable()>
        Public Class EnergyGraphData
            Public ID As Integer
            Public Name As String = ""
            Public Type As Integer
            Public Interval As Integer
            ''' <summary>
            ''' The first and last day of a graph that is not dynamic; Nothing while unset (the
            ''' database keeps an unset date as an empty text).
            ''' </summary>
            Public StartDate As Date?
            Public EndDate As Date?
            Public GoBack As Integer
            Public gbInterval As Integer
            Public Timespan As Integer
            Public tsInterval As Integer
            Public FirstOf As Boolean
            Public DynamicCalc As Boolean
            Public dvRefs As String = ""
            Public Width As Integer
            Public Height As Integer
            Public MobileWidth As Integer
            Public MobileHeight As Integer
            Public DefaultGraph As Boolean
            Public YAxis As Integer
            Public IsLocked As Boolean
            Public IsVisible As Boolean = True
            Public MultiLayered As Boolean
            Public LinkedIDs As String = ""
            Public AdditionalParameters As String = ""
        End Class

    End Class

End Namespace

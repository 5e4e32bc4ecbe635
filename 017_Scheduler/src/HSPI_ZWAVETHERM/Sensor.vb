' Models one temperature sensor whose settings arrive as a single string of fields separated by
' the text ID. The constructor parses that string into name, number, correction, averaging status
' and type. Temperature and State are never set there, so they start at 0 and NotPresent until
' assigned. The class is serializable and marshals by reference across application domains.
Namespace HSPI_ZWAVETHERM
<Serializable()> _
Public Class Sensor : Inherits MarshalByRefObject

    ''' <summary>
    ''' Fields are Name, Number, Correction, InAverage and Type in that order, so HallID3ID-2ID1ID2
    ''' gives Number 3, Correction -2, InAverage Disabled and Type Thermistor. Empty fields fall
    ''' back to 0, 0, Enabled and Thermistor, and the default argument splits into five empty
    ''' fields. A name containing ID shifts every later field. Fewer than five fields throw inside
    ''' the Try, which logs the error and keeps whatever was already assigned.
    ''' </summary>
    Public Sub New(Optional ByVal info As String = "IDIDIDID")
        Dim Sarr() As String

        Try
            Sarr = Split(info, "ID")
            Me.Name = Sarr(0)
            If Sarr(1) = "" Then Sarr(1) = "0"
            Me.Number = CInt(Sarr(1))
            If Sarr(2) = "" Then Sarr(2) = "0"
            Me.Correction = CInt(Sarr(2))
            If Sarr(3) = "" Then Sarr(3) = CStr(TSS.Enabled)
            Me.InAverage = CType(CInt(Sarr(3)), TSS)
            If Sarr(4) = "" Then Sarr(4) = CStr(TST.Thermistor)
            Me.Type = CType(CInt(Sarr(4)), TST)

        Catch ex As Exception
            hsiface.WriteLog(IFACE_NAME, "Error in New Sensor, " & ex.Message)
        End Try
    End Sub

    'property Name As String
    Private mvarName As String
    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property

    'property Temperature As Double
    Private mvarTemperature As Double  ' Is always double
    Public Property Temperature() As Double
        Get
            Temperature = mvarTemperature
        End Get
        Set(ByVal Value As Double)
            mvarTemperature = Value
        End Set
    End Property

    'property Correction As int
    Private mvarCorrection As Integer
    Public Property Correction() As Integer
        Get
            Correction = mvarCorrection
        End Get
        Set(ByVal Value As Integer)
            mvarCorrection = Value
        End Set
    End Property

    Private mvarNumber As Integer
    Public Property Number() As Integer
        Get
            Number = mvarNumber
        End Get
        Set(ByVal Value As Integer)
            mvarNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared by State and InAverage; integers in the sensor string map straight onto these
    ''' members.
    ''' </summary>
    Public Enum TSS As Integer
        NotPresent = 0
        Disabled = 1
        Enabled = 2
    End Enum

    'property state As TSS
    Private mvarState As TSS
    Public Property State() As TSS
        Get
            State = mvarState
        End Get
        Set(ByVal Value As TSS)
            mvarState = Value
        End Set
    End Property

    'property in_average As TSS
    Private mvarInAverage As TSS
    Public Property InAverage() As TSS
        Get
            InAverage = mvarInAverage
        End Get
        Set(ByVal Value As TSS)
            mvarInAverage = Value
        End Set
    End Property

    Public Enum TST As Integer
        Analog = 1
        Thermistor = 2
    End Enum

    'property type As TST
    Private mvarType As TST
    Public Property Type() As TST
        Get
            Type = mvarType
        End Get
        Set(ByVal Value As TST)
            mvarType = Value
        End Set
    End Property
End Class
End Namespace

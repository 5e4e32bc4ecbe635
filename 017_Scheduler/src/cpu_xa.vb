' Exposes a COM class, cpu_xa, whose methods pass point, variable and infrared requests on to the
' shared object gcpuxa, and a Friend class, cpuxa, that carries such requests to a plugin found by
' name in the host's plugin collection. cpuxa looks the plugin up once, caches it in OcelotRef,
' and calls it late-bound through Object. Before some calls it polls the plugin's IsBusy flag
' every 10 ms while pumping Windows messages. Many methods run under On Error Resume Next, so
' failures are dropped and numeric functions return 0, while a missing plugin is reported through
' WriteMon.
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed GUIDs give COM clients a stable class, interface and event identity, and "cpuxa" is
''' the ProgId they create the object by; changing any of them breaks clients registered against the
''' old values. Deriving from MarshalByRefObject makes remote callers work on this instance by
''' reference rather than on a copy.
''' </summary>
<ComClass(cpu_xa.ClassId, cpu_xa.InterfaceId, cpu_xa.EventsId), ProgId("cpuxa")> _
Public Class cpu_xa
    Inherits MarshalByRefObject

    Public Const ClassId As String = "8DD7E523-F241-45D5-8550-8B58D12FC433"
    Public Const InterfaceId As String = "92753A54-2754-440E-8267-767F2888661C"
    Public Const EventsId As String = "F0777B24-5A96-4481-81F0-0C2ACDCD5C1F"

    Public Sub SetTimeOut(timeout As Short)
        gcpuxa.SetTimeOut(timeout)
    End Sub

    Public Sub SetPoint(unit As Short, point As Short, value As Short)
        ' Errors from the forwarded call are dropped, so the caller gets no sign of a failure.
        On Error Resume Next
        gcpuxa.SetPoint(unit, point, value)
    End Sub

    ''' <summary>
    ''' digital picks the reading: True reads a digital point through GetPoint, False reads an
    ''' analog input through GetAnalogInput; after an error the result stays 0.
    ''' </summary>
    Public Function GetPoint(unit As Short, point As Short, digital As Boolean) As Short
        On Error Resume Next
        If digital Then
            GetPoint = gcpuxa.GetPoint(unit, point)
        Else
            GetPoint = gcpuxa.GetAnalogInput(unit, point)
        End If
    End Function

    Public Sub PlayIR(loc_Renamed As Short)
        On Error Resume Next
        gcpuxa.PlayIR(loc_Renamed)
    End Sub

    Public Function LearnIRStart(loc_Renamed As Short) As Object
        On Error Resume Next
        gcpuxa.LearnIRStart(loc_Renamed)
    End Function

    Public Sub LearnIREnd()
        On Error Resume Next
        gcpuxa.LearnIREnd()
    End Sub

    Public Sub SendRaw(ByRef buf() As Byte)
        On Error Resume Next
        gcpuxa.xasend(buf)
    End Sub

    ''' <summary>
    ''' The Short is widened to Integer for the shared SetVar; SetVarLong takes the full Integer
    ''' range, for example 70000, which this overload cannot carry.
    ''' </summary>
    Public Sub SetVar(vnum As Short, data As Short)
        gcpuxa.SetVar(vnum, CInt(data))
    End Sub

    Public Sub SetVarLong(vnum As Short, data As Integer)
        gcpuxa.SetVar(vnum, data)
    End Sub

    Public Sub PlayRemoteIR(addr As Short, zone As Short, loc_Renamed As Short)
        On Error Resume Next
        gcpuxa.PlayRemoteIR(addr, zone, loc_Renamed)
    End Sub

    Public Function GetVar(ByRef vnum As Short) As Short
        ' Error trapping is off here, unlike in the wrappers above, so any error raised by gcpuxa
        ' reaches the caller as well.
        On Error GoTo 0
        ' A value outside -32768..32767 makes CShort fail, and the overflow error reaches
        ' the caller (e.g. 40000).
        GetVar = CShort(gcpuxa.GetVar(vnum))
    End Function

    ''' <summary>
    ''' COM creation needs a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

End Class

''' <summary>
''' Member names such as IsBusy and GetPoint are resolved on the plugin at run time, so a missing
''' member raises an error that On Error Resume Next then drops.
''' </summary>
Friend Class cpuxa

    ''' <summary>
    ''' Once set, this reference is reused by every later call and is never cleared; while it is
    ''' Nothing, each call looks the plugin up again.
    ''' </summary>
    Private OcelotRef As Object

    Public Function GetAnalogInput(ByRef unit As Short, ByRef point As Short) As Short
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Function
        End If
        ' Do...Loop While runs its body before the first test, so each call waits at least 10 ms;
        ' DoEvents keeps this thread's window messages flowing while the plugin reports IsBusy.
        Do
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        Loop While ocelot.IsBusy
        GetAnalogInput = ocelot.GetAnalogInput(unit, point)
    End Function

    ''' <summary>
    ''' Reads at once, without the IsBusy wait that GetAnalogInput makes.
    ''' </summary>
    Public Function GetPoint(ByRef unit As Short, ByRef point As Short) As Short
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Function
        End If
        GetPoint = ocelot.GetPoint(unit, point)
    End Function

    Public Sub SetPoint(ByRef unit As Short, ByRef point As Short, ByRef value As Short)
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Sub
        End If
        ocelot.SetPoint(unit, point, value)
    End Sub

    Public Sub PlayIR(ByRef loc_Renamed As Integer)
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Sub
        End If
        ' The extra parentheses pass a copy, so the plugin cannot change the caller's ByRef
        ' variable.
        ocelot.PlayIR((loc_Renamed))
    End Sub

    Public Sub PlayRemoteIR(ByRef addr As Short, ByRef zone As Short, ByRef loc_Renamed As Short)
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Sub
        End If
        Do
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        Loop While ocelot.IsBusy
        ocelot.PlayRemoteIR(addr, zone, loc_Renamed)
    End Sub

    ''' <summary>
    ''' Fetches the plugin by name from the collection returned by the host interface; any exception
    ''' returns Nothing and leaves OcelotRef unset, so the next call tries again.
    ''' </summary>
    Private Function GetOcelotRef() As Object
        Dim plugins As Object
        Try
            If OcelotRef Is Nothing Then
                plugins = gHSPI.GetHSComInterface().GetPlugins
                OcelotRef = plugins("Applied Digital Ocelot")
            End If
            Return OcelotRef
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub LearnIRStart(ByRef loc_Renamed As Short)
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Sub
        End If
        Do
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        Loop While ocelot.IsBusy
        ocelot.LearnIRStart(loc_Renamed)
    End Sub

    Public Sub LearnIREnd()
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Sub
        End If
        Do
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        Loop While ocelot.IsBusy
        ocelot.LearnIREnd()
    End Sub

    Public Function SetVar(ByRef vnum As Short, ByRef data As Integer) As Short
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Function
        End If
        Do
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        Loop While ocelot.IsBusy
        ocelot.SetVar(vnum, data)
    End Function

    Public Function GetVar(ByRef vnum As Short) As Integer
        On Error Resume Next
        Dim ocelot As Object = GetOcelotRef()
        If ocelot Is Nothing Then
            WriteMon("Error", "Ocelot not configured", "")
            Exit Function
        End If
        ' Reads at once, without waiting on IsBusy as SetVar does.
        GetVar = ocelot.GetVar(vnum)
    End Function

    Public Function xasend(ByRef buf() As Byte) As Short
        Return 0
    End Function

    Public Sub SetTimeOut(ByRef timeout As Short)
    End Sub

End Class

Imports System.ServiceProcess
Imports Scheduler
Imports System.IO
Imports System.Reflection
Imports System.Diagnostics

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    ' Overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        '
        'Service1
        '
        Me.ServiceName = "TalteLix"

    End Sub

#End Region


    Private gSC_main As SC_main
    Public Shadows Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim sPath As String = ""
        Dim sVersion As String = ""

        ' When another instance is detected, gSC_main is never created and the engine is not
        ' started.
        If IsBravoBexRunning() Then
            Exit Sub
        End If
        gSC_main = New SC_main
        ' The program folder without a trailing separator, e.g. "C:\App\" gives "C:\App" (mono-service gives
        ' BaseDirectory without the separator, so GetDirectoryName would give the parent folder).
        sPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar)
        gSC_main.SetPath(sPath)
        sVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & _
         FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMinorPart & "." & _
         FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileBuildPart & "." & _
         FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FilePrivatePart

        gSC_main.SetEXEVersion(sVersion)
        gSC_main.RunningAsService = True
        gSC_main.Init()

    End Sub

    Protected Overrides Sub OnStop()

        ' Errors from ShutDown or the wait are not passed back to the service controller.
        On Error Resume Next
        If gSC_main Is Nothing Then
            Exit Sub
        End If
        Dim StopTime As Date
        StopTime = Now.AddMinutes(2)
        gSC_main.ShutDown()
        ' Polls once a second until the engine reports completion or two minutes have passed.
        Do Until Now > StopTime Or gSC_main.gShutDownComplete = True
            System.Threading.Thread.Sleep(1000)
        Loop
        ' The core's own threads would keep the process alive after the stop, so the process ends here,
        ' once the core has shut down; first its remoting channels stop listening (under Mono the
        ' process does not end while threads wait for connections on them).
        For Each ch As System.Runtime.Remoting.Channels.IChannel In System.Runtime.Remoting.Channels.ChannelServices.RegisteredChannels
            If TypeOf ch Is System.Runtime.Remoting.Channels.IChannelReceiver Then DirectCast(ch, System.Runtime.Remoting.Channels.IChannelReceiver).StopListening(Nothing)
        Next
        End

    End Sub
    Function IsBravoBexRunning() As Boolean
        Dim myArr() As System.Diagnostics.Process
        Dim i As Integer
        Dim k As Integer = 0
        myArr = System.Diagnostics.Process.GetProcesses()
        Dim TI As New TimeSpan
        ' A list with only one process skips the search and returns False.
        If UBound(myArr) > 0 Then
            For i = 0 To UBound(myArr)
                Try
                    If myArr(i).ProcessName.Trim.ToUpper() = "BRAVOBEX" Then
                        k += 1
                        ' Returns True only when a second matching process is found; a single
                        ' match does not count as running.
                        If k = 2 Then
                            Return True
                        End If
                    End If
                Catch ex As Exception When Err.Number <> 5
                Catch ex As Exception When Err.Number = 5
                End Try ' Will Access a Terminating process quite often so just disregard the error
            Next

        End If
        Return False
    End Function
End Class

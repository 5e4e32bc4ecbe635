' Stand-in for the vendor's licence server. The licence class of the core (clsRegister) posts one
' JSON object per request ({"action": ..., "product": ..., "license_id": ..., "password": ...}) and
' reads one JSON object back ({"result", "code", "message"}). This stand-in listens on the loopback
' address only and refuses every request: it registers, checks and issues no licence, so nothing is
' ever licensed through it.
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class LicenseServer
    Implements IDisposable

    ''' <summary>The port the stand-in listens on when none is given.</summary>
    Public Const DefaultPort As Integer = 8741
    ''' <summary>The code of a refusal (any code other than 0, 100, 101, 103, 300 and 301 is one).</summary>
    Public Const RefusedCode As Integer = 403
    ''' <summary>The reason every answer gives.</summary>
    Public Const RefusedMessage As String = "The licence server refused the request: it registers no licence."

    Private ReadOnly _listener As New HttpListener
    Private _thread As Thread
    Private _requests As Integer

    ''' <summary>The URL requests are posted to: http://127.0.0.1:port/license</summary>
    Public ReadOnly Property Url As String

    ''' <summary>The number of requests answered so far.</summary>
    Public ReadOnly Property Requests As Integer
        Get
            Return Thread.VolatileRead(_requests)
        End Get
    End Property

    Public Sub New(Optional ByVal port As Integer = DefaultPort)
        Url = "http://127.0.0.1:" & port.ToString & "/license"
        _listener.Prefixes.Add("http://127.0.0.1:" & port.ToString & "/")
    End Sub

    ''' <summary>Starts answering requests on a background thread.</summary>
    Public Sub Start()
        _listener.Start()
        _thread = New Thread(AddressOf Serve) With {.IsBackground = True, .Name = "Licence server stand-in"}
        _thread.Start()
    End Sub

    Public Sub [Stop]()
        Try
            _listener.Stop()
            _listener.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Try
                Dim action As String = ""
                Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    action = ActionOf(sr.ReadToEnd())
                End Using
                Dim body As String = "{""result"":""fail"",""code"":" & RefusedCode.ToString & ",""action"":""" & action & """,""message"":""" & RefusedMessage & """}"
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
                ctx.Response.StatusCode = 200
                ctx.Response.ContentType = "application/json"
                ctx.Response.ContentLength64 = bytes.Length
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.OutputStream.Close()
                Interlocked.Increment(_requests)
                Console.WriteLine(Now.ToString("HH:mm:ss") & " refused " & If(action = "", "a request", action))
            Catch ex As Exception
                Try
                    ctx.Response.Abort()
                Catch ex2 As Exception
                End Try
            End Try
        Loop
    End Sub

    ''' <summary>The "action" field of a request, for the console line (letters and _ only).</summary>
    Private Shared Function ActionOf(ByVal json As String) As String
        Dim at As Integer = json.IndexOf("""action""", StringComparison.Ordinal)
        If at < 0 Then Return ""
        Dim q1 As Integer = json.IndexOf(""""c, json.IndexOf(":"c, at) + 1)
        If q1 < 0 Then Return ""
        Dim q2 As Integer = json.IndexOf(""""c, q1 + 1)
        If q2 < 0 Then Return ""
        Dim sb As New StringBuilder
        For Each c As Char In json.Substring(q1 + 1, q2 - q1 - 1)
            If Char.IsLetterOrDigit(c) OrElse c = "_"c Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

End Class

''' <summary>
''' Runs the stand-in on its own: LicenseServer.exe [port] (default 8741) until the process is ended.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = LicenseServer.DefaultPort
        If args.Length > 0 Then Integer.TryParse(args(0), port)
        Dim server As New LicenseServer(port)
        server.Start()
        Console.WriteLine("Licence server stand-in at " & server.Url & ": every request is refused.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

' Stand-in for the maker's update/package server, cloud backup server and dynamic-DNS service: one
' loopback HTTP listener (127.0.0.1 only) that hands each request to the part standing in for the
' server it is meant for (PackageServer.vb, CloudBackup.vb, DynamicDns.vb) and keeps a list of the
' requests it answered. It serves only what the caller put in its folder (Root); nothing licenses
' anything through it.
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class UpdateServer
    Implements IDisposable

    ''' <summary>The port the stand-in listens on when none is given.</summary>
    Public Const DefaultPort As Integer = 8742

    Private ReadOnly _listener As New HttpListener
    Private _thread As Thread
    Private ReadOnly _requests As New List(Of String)

    ''' <summary>The server's address, e.g. http://127.0.0.1:8742 (no slash at the end).</summary>
    Public ReadOnly Property Url As String

    ''' <summary>The folder whose files are served (update lists, packages).</summary>
    Public Property Root As String

    Public Sub New(ByVal root As String, Optional ByVal port As Integer = DefaultPort)
        Me.Root = root
        Url = "http://127.0.0.1:" & port.ToString
        _listener.Prefixes.Add(Url & "/")
    End Sub

    ''' <summary>The requests answered so far, as "METHOD /path?query".</summary>
    Public ReadOnly Property Requests As List(Of String)
        Get
            SyncLock _requests
                Return New List(Of String)(_requests)
            End SyncLock
        End Get
    End Property

    ''' <summary>Starts answering requests on a background thread.</summary>
    Public Sub Start()
        _listener.Start()
        _thread = New Thread(AddressOf Serve) With {.IsBackground = True, .Name = "Update server stand-in"}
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
                SyncLock _requests
                    _requests.Add(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery)
                End SyncLock
                Dim path As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath)
                If Not (AnswerDynamicDns(ctx, path) OrElse AnswerCloudBackup(ctx, path) OrElse AnswerPackages(ctx, path)) Then
                    Answer(ctx, 404, "text/plain", Encoding.UTF8.GetBytes("ERROR: not found: " & path))
                End If
            Catch ex As Exception
                Try
                    ctx.Response.Abort()
                Catch ex2 As Exception
                End Try
            End Try
        Loop
    End Sub

    ''' <summary>Sends one answer and closes it.</summary>
    Private Shared Sub Answer(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal contentType As String, ByVal body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.OutputStream.Close()
    End Sub

    Private Shared Sub AnswerText(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal text As String)
        Answer(ctx, status, "text/plain", Encoding.UTF8.GetBytes(text))
    End Sub

End Class

''' <summary>
''' Runs the stand-in on its own: UpdateServer.exe [port] [folder] (default 8742 and the current
''' folder) until the process is ended.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args As String())
        Dim port As Integer = UpdateServer.DefaultPort
        If args.Length > 0 Then Integer.TryParse(args(0), port)
        Dim root As String = If(args.Length > 1, args(1), Directory.GetCurrentDirectory())
        Dim server As New UpdateServer(root, port)
        server.Start()
        Console.WriteLine("Update, cloud backup and dynamic-DNS server stand-in at " & server.Url & ", serving " & root & "; licence requests are refused.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

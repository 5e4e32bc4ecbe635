Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.Hosting

Namespace ASPHost

    ''' <summary>
    ''' Runs the .aspx pages of the html folder for the web server: an ASP.NET application domain
    ''' over cPhysicalDirectory (virtual path cVirtualPath), in which each request is run and its
    ''' answer written to the browser's socket (skt). The request is described by the fields set
    ''' before ProcessRequestToString: action (GET/POST), headers (name, value, name, value…),
    ''' remote_ip, username and the body given to AddPostBuffer. ParameterData (the API object) is
    ''' handed to every page as Context.Items("Content").
    ''' </summary>
    Public Class ASPRuntimeHost

        Public cVirtualPath As String = "/"
        Public cPhysicalDirectory As String = ""
        Public cApplicationBase As String = ""
        Public ParameterData As Object
        ''' <summary>Assemblies (";" separated) copied into the application's bin folder at Start.</summary>
        Public ShadowCopyAssemblies As String = ""
        Public bError As Boolean
        Public cErrorMsg As String = ""
        Public busy As Boolean
        Public skt As Socket
        Public action As String = "GET"
        Public username As String = ""
        Public headers As ArrayList
        Public remote_ip As String = ""

        Private mWorker As ASPWorker
        Private mPost() As Byte

        ''' <summary>
        ''' Creates the application domain. On failure bError is set and cErrorMsg says why.
        ''' </summary>
        Public Sub Start()
            bError = False
            cErrorMsg = ""
            Try
                If String.IsNullOrEmpty(cPhysicalDirectory) Then Throw New ApplicationException("No folder for the pages")
                Dim bin As String = Path.Combine(cPhysicalDirectory, "bin")
                Directory.CreateDirectory(bin)
                ' The page domain loads its assemblies from its own bin folder.
                Dim own As String = GetType(ASPRuntimeHost).Assembly.Location
                Dim list As New List(Of String)
                If Not String.IsNullOrEmpty(own) Then list.Add(own)
                If ShadowCopyAssemblies IsNot Nothing Then list.AddRange(ShadowCopyAssemblies.Split(";"c))
                For Each f As String In list
                    Dim src As String = f.Trim
                    If src = "" OrElse Not File.Exists(src) Then Continue For
                    Dim dst As String = Path.Combine(bin, Path.GetFileName(src))
                    Try
                        If Not File.Exists(dst) OrElse File.GetLastWriteTimeUtc(src) > File.GetLastWriteTimeUtc(dst) OrElse New FileInfo(src).Length <> New FileInfo(dst).Length Then
                            File.Copy(src, dst, True)
                        End If
                    Catch ex As Exception
                        ' A file in use keeps its older copy.
                    End Try
                Next
                mWorker = CType(ApplicationHost.CreateApplicationHost(GetType(ASPWorker), cVirtualPath, cPhysicalDirectory), ASPWorker)
                mWorker.Init(ParameterData, cApplicationBase)
            Catch ex As Exception
                bError = True
                cErrorMsg = ex.Message
                mWorker = Nothing
            End Try
        End Sub

        Public Sub [Stop]()
            Try
                If mWorker IsNot Nothing Then mWorker.Unload()
            Catch ex As Exception
            End Try
            mWorker = Nothing
        End Sub

        ''' <summary>The body of the next request (a POST); params is not used.</summary>
        Public Sub AddPostBuffer(ByVal data() As Byte, ByVal params As Object)
            mPost = data
        End Sub

        ''' <summary>
        ''' Runs the page (a path under the html folder, "\" or "/" separated) with the query
        ''' text, sends the answer to skt and closes it. Returns the body of the answer.
        ''' </summary>
        Public Function ProcessRequestToString(ByVal page As String, ByVal query As String) As String
            busy = True
            Try
                If mWorker Is Nothing Then Throw New ApplicationException("The ASP.NET host is not running")
                Dim vpath As String = If(page, "").Replace("\", "/")
                If Not vpath.StartsWith("/") Then vpath = "/" & vpath
                Dim hdrs() As String
                If headers Is Nothing Then
                    hdrs = New String() {}
                Else
                    hdrs = CType(headers.ToArray(GetType(String)), String())
                End If
                Dim r As ASPResponse = mWorker.Process(If(action, "GET"), vpath, If(query, ""), hdrs, mPost, If(remote_ip, ""), If(username, ""))
                mPost = Nothing
                SendResponse(r)
                Return Encoding.UTF8.GetString(If(r.Body, New Byte() {}))
            Finally
                busy = False
            End Try
        End Function

        Private Sub SendResponse(ByVal r As ASPResponse)
            If skt Is Nothing Then Exit Sub
            Dim sb As New StringBuilder
            sb.Append("HTTP/1.1 ").Append(r.Status.ToString).Append(" ").Append(If(r.StatusText, "OK")).Append(vbCrLf)
            Dim body() As Byte = If(r.Body, New Byte() {})
            If r.Headers IsNot Nothing Then
                For i As Integer = 0 To r.Headers.Length - 2 Step 2
                    Dim n As String = r.Headers(i)
                    If n.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) OrElse n.Equals("Connection", StringComparison.OrdinalIgnoreCase) OrElse n.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase) Then Continue For
                    sb.Append(n).Append(": ").Append(r.Headers(i + 1)).Append(vbCrLf)
                Next
            End If
            sb.Append("Content-Length: ").Append(body.Length.ToString).Append(vbCrLf)
            sb.Append("Connection: close").Append(vbCrLf).Append(vbCrLf)
            Try
                skt.Send(Encoding.ASCII.GetBytes(sb.ToString))
                If body.Length > 0 Then skt.Send(body)
                skt.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            Try
                skt.Close()
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>The answer to one page request, carried back from the page domain.</summary>
    <Serializable()>
    Public Class ASPResponse
        Public Status As Integer = 200
        Public StatusText As String = "OK"
        ''' <summary>Header names and values in turn.</summary>
        Public Headers() As String
        Public Body() As Byte
    End Class

    ''' <summary>
    ''' Lives in the page domain and runs the requests there.
    ''' </summary>
    Public Class ASPWorker
        Inherits MarshalByRefObject

        ''' <summary>The object given to the pages as Context.Items("Content").</summary>
        Friend Shared Content As Object
        Private Shared mProbeDir As String = ""
        Private Shared mModuleAdded As Boolean

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Sub Init(ByVal parameterData As Object, ByVal applicationBase As String)
            Content = parameterData
            mProbeDir = If(applicationBase, "")
            ' Assemblies that are not in the bin folder are looked for in the program folder.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Resolve
            If Not mModuleAdded Then
                Try
                    HttpApplication.RegisterModule(GetType(ContentModule))
                    mModuleAdded = True
                Catch ex As Exception
                    ' Without the module, ContentModule must be named in the pages' web.config.
                End Try
            End If
        End Sub

        Private Shared Function Resolve(sender As Object, e As ResolveEventArgs) As Assembly
            Try
                Dim n As String = New AssemblyName(e.Name).Name & ".dll"
                For Each d As String In New String() {mProbeDir, Path.Combine(mProbeDir, "bin")}
                    If d = "" Then Continue For
                    Dim f As String = Path.Combine(d, n)
                    If File.Exists(f) Then Return Assembly.LoadFrom(f)
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function Process(ByVal verb As String, ByVal vpath As String, ByVal query As String, ByVal headers() As String, ByVal body() As Byte, ByVal remoteIp As String, ByVal user As String) As ASPResponse
            Dim wr As New ASPWorkerRequest(verb, vpath, query, headers, body, remoteIp, user)
            HttpRuntime.ProcessRequest(wr)
            wr.WaitDone(120000)
            Return wr.Result
        End Function

        Public Sub Unload()
            Try
                HttpRuntime.UnloadAppDomain()
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Puts the API object into Context.Items("Content") of every request.
    ''' </summary>
    Public Class ContentModule
        Implements IHttpModule

        Public Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.BeginRequest, Sub(sender As Object, e As EventArgs)
                                                 Try
                                                     CType(sender, HttpApplication).Context.Items("Content") = ASPWorker.Content
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' One request as ASP.NET sees it: method, path, query, headers and body from the web
    ''' server; the answer is collected in memory (ASPResponse).
    ''' </summary>
    Friend Class ASPWorkerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly mVerb As String
        ''' <summary>The page's virtual path from the application root ("/dir/page.aspx").</summary>
        Private ReadOnly mPath As String
        Private ReadOnly mQuery As String
        Private ReadOnly mHeaders As New List(Of KeyValuePair(Of String, String))
        Private ReadOnly mBody() As Byte
        Private ReadOnly mRemote As String
        Private ReadOnly mUser As String
        Private ReadOnly mOut As New MemoryStream
        Private ReadOnly mOutHeaders As New List(Of String)
        Private mStatus As Integer = 200
        Private mStatusText As String = "OK"
        Private ReadOnly mDone As New Threading.ManualResetEvent(False)

        Public Sub New(ByVal verb As String, ByVal vpath As String, ByVal query As String, ByVal headers() As String, ByVal body() As Byte, ByVal remoteIp As String, ByVal user As String)
            MyBase.New(vpath.TrimStart("/"c), query, New StringWriter)
            mVerb = verb.ToUpper
            mPath = "/" & vpath.TrimStart("/"c)
            mQuery = If(query, "")
            If headers IsNot Nothing Then
                For i As Integer = 0 To headers.Length - 2 Step 2
                    mHeaders.Add(New KeyValuePair(Of String, String)(headers(i), headers(i + 1)))
                Next
            End If
            mBody = If(body, New Byte() {})
            mRemote = remoteIp
            mUser = user
        End Sub

        Public ReadOnly Property Result As ASPResponse
            Get
                Dim r As New ASPResponse
                r.Status = mStatus
                r.StatusText = mStatusText
                r.Headers = mOutHeaders.ToArray
                r.Body = mOut.ToArray
                Return r
            End Get
        End Property

        Public Sub WaitDone(ByVal ms As Integer)
            mDone.WaitOne(ms)
        End Sub

        Private Function Header(ByVal name As String) As String
            For Each kv As KeyValuePair(Of String, String) In mHeaders
                If kv.Key.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
            Next
            Return Nothing
        End Function

        ' The base class takes its page for one in the application's root folder (a "/" in it starts
        ' the path info); pages in folders below it are named here in full.
        Public Overrides Function GetUriPath() As String
            Return CombineVirtual(GetAppPath, mPath)
        End Function

        Public Overrides Function GetFilePath() As String
            Return GetUriPath()
        End Function

        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function

        Public Overrides Function GetRawUrl() As String
            If mQuery = "" Then Return GetUriPath()
            Return GetUriPath() & "?" & mQuery
        End Function

        Public Overrides Function GetFilePathTranslated() As String
            Return Path.Combine(GetAppPathTranslated, mPath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
        End Function

        Private Shared Function CombineVirtual(ByVal app As String, ByVal page As String) As String
            If String.IsNullOrEmpty(app) OrElse app = "/" Then Return page
            Return app.TrimEnd("/"c) & page
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return mVerb
        End Function

        Public Overrides Function GetRemoteAddress() As String
            If String.IsNullOrEmpty(mRemote) Then Return MyBase.GetRemoteAddress()
            Return mRemote
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Dim v As String = Header(HttpWorkerRequest.GetKnownRequestHeaderName(index))
            If v Is Nothing AndAlso index = HeaderContentLength AndAlso mBody.Length > 0 Then v = mBody.Length.ToString
            Return v
        End Function

        Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
            Return Header(name)
        End Function

        Public Overrides Function GetUnknownRequestHeaders() As String()()
            Dim l As New List(Of String())
            For Each kv As KeyValuePair(Of String, String) In mHeaders
                If HttpWorkerRequest.GetKnownRequestHeaderIndex(kv.Key) < 0 Then l.Add(New String() {kv.Key, kv.Value})
            Next
            Return l.ToArray
        End Function

        Public Overrides Function GetServerVariable(ByVal name As String) As String
            Select Case name.ToUpper
                Case "LOGON_USER", "AUTH_USER", "REMOTE_USER" : Return mUser
            End Select
            Return MyBase.GetServerVariable(name)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return mBody
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
            mStatus = statusCode
            mStatusText = statusDescription
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            mOutHeaders.Add(HttpWorkerRequest.GetKnownResponseHeaderName(index))
            mOutHeaders.Add(value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            mOutHeaders.Add(name)
            mOutHeaders.Add(value)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            If length > 0 Then mOut.Write(data, 0, length)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
            Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                SendFromStream(fs, offset, length)
            End Using
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
            Using fs As New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(handle, False), FileAccess.Read)
                SendFromStream(fs, offset, length)
            End Using
        End Sub

        Private Sub SendFromStream(ByVal fs As Stream, ByVal offset As Long, ByVal length As Long)
            If length < 0 Then length = fs.Length - offset
            fs.Seek(offset, SeekOrigin.Begin)
            Dim buf(65535) As Byte
            While length > 0
                Dim n As Integer = fs.Read(buf, 0, CInt(Math.Min(buf.Length, length)))
                If n <= 0 Then Exit While
                mOut.Write(buf, 0, n)
                length -= n
            End While
        End Sub

        Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        End Sub

        Public Overrides Sub EndOfRequest()
            mDone.Set()
        End Sub

    End Class

    ''' <summary>
    ''' Settings of the framework's HTTP client for the program.
    ''' </summary>
    Public Class csutils

        ''' <summary>
        ''' Lets the framework's HTTP client read answers whose headers break the HTTP rules
        ''' (useUnsafeHeaderParsing), as many devices send them. False when the runtime has no
        ''' such setting.
        ''' </summary>
        Public Shared Function SetAllowUnsafeHeaderParsing20() As Boolean
            Try
                Dim asm As Assembly = Assembly.GetAssembly(GetType(System.Net.Configuration.SettingsSection))
                If asm Is Nothing Then Return False
                Dim t As Type = asm.GetType("System.Net.Configuration.SettingsSectionInternal")
                If t Is Nothing Then Return False
                Dim inst As Object = t.InvokeMember("Section", BindingFlags.Static Or BindingFlags.GetProperty Or BindingFlags.NonPublic, Nothing, Nothing, New Object() {})
                If inst Is Nothing Then Return False
                Dim f As FieldInfo = t.GetField("useUnsafeHeaderParsing", BindingFlags.NonPublic Or BindingFlags.Instance)
                If f Is Nothing Then Return False
                f.SetValue(inst, True)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace

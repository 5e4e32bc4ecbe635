' MultiPartStream hands a camera's response body on as a read-only, forward-only stream and
' disposes the inner stream with itself. AutomaticMultiPartReader takes any stream.
' StartProcessing runs ReadProc on a background thread, which scans the bytes for JPEG start and
' end marks and raises PartReady on that thread with each picture. mStop is checked only before
' each Read, so StopProcessing also closes the stream to end a Read that is waiting. ReadProc
' clears _reading when it ends.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading

Namespace HSPI_HSTOUCH.camview

    ''' <summary>
    ''' The body of a camera's MJPEG answer (multipart/x-mixed-replace): the response stream, read
    ''' as it comes, and the kind of camera that sends it.
    ''' </summary>
    Public Class MultiPartStream
        Inherits Stream

        ''' <summary>
        ''' Owned by this wrapper: Dispose disposes it.
        ''' </summary>
        Private ReadOnly mInner As Stream
        Public ReadOnly CamType As IpCamController.camtype

        Public Sub New(ByVal inner As Stream, ByVal camtype As IpCamController.camtype)
            mInner = inner
            Me.CamType = camtype
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException
            End Get
            Set(value As Long)
                Throw New NotSupportedException
            End Set
        End Property

        ''' <summary>
        ''' Passes straight through, so a read may return fewer bytes than count, and 0 at the end
        ''' of the stream.
        ''' </summary>
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return mInner.Read(buffer, offset, count)
        End Function

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException
        End Sub

        ''' <summary>
        ''' A failure while disposing the inner stream is swallowed so that the base Dispose still
        ''' runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    mInner.Dispose()
                Catch ex As Exception
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Reads an MJPEG stream on a thread of its own and raises PartReady with each complete JPEG
    ''' picture (from its start mark FF D8 to its end mark FF D9), whatever the part headers and
    ''' boundary of the stream are. Reading stops at the end of the stream or on StopProcessing.
    ''' </summary>
    Public Class AutomaticMultiPartReader

        Public Event PartReady As EventHandler(Of PartReadyEventArgs)

        ''' <summary>True while the reading thread runs.</summary>
        Public _reading As Boolean

        Private ReadOnly mStream As Stream
        Private mThread As Thread
        ''' <summary>
        ''' Set by StopProcessing; the thread still finishes the buffer it holds, so a picture may
        ''' be raised after the call.
        ''' </summary>
        Private mStop As Boolean

        ''' <summary>A picture larger than this is dropped (a broken stream).</summary>
        Private Const MAX_PART As Integer = 8 * 1024 * 1024

        Public Sub New(ByVal stream As Stream)
            mStream = stream
        End Sub

        Public Sub StartProcessing()
            ' A second call while the thread runs does nothing. After the thread ends, a call
            ' starts a new thread on the same stream, which StopProcessing may have closed.
            If _reading Then Exit Sub
            mStop = False
            _reading = True
            mThread = New Thread(AddressOf ReadProc)
            mThread.IsBackground = True
            mThread.Name = "MJPEG reader"
            mThread.Start()
        End Sub

        Public Sub StopProcessing()
            mStop = True
            Try
                mStream.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ReadProc()
            Dim buf(65535) As Byte
            Dim part As New MemoryStream
            Dim inPart As Boolean = False
            ' The previous byte, or -1 for none. It is kept across reads, so a mark split between
            ' two reads is still found (FF last in one read, D8 first in the next).
            Dim prev As Integer = -1
            Try
                While Not mStop
                    Dim n As Integer = mStream.Read(buf, 0, buf.Length)
                    If n <= 0 Then Exit While
                    For i As Integer = 0 To n - 1
                        Dim b As Integer = buf(i)
                        If Not inPart Then
                            ' Outside a picture every byte is dropped until FF D8 is seen.
                            If prev = &HFF AndAlso b = &HD8 Then
                                inPart = True
                                part.SetLength(0)
                                part.WriteByte(&HFF)
                                part.WriteByte(&HD8)
                                ' Cleared so that the mark's D8 cannot start another mark.
                                prev = -1
                                Continue For
                            End If
                        Else
                            ' Each byte is written before the end test, so the picture includes
                            ' its FF D9. An FF D8 inside a picture is kept as data, and the first
                            ' FF D9 ends it.
                            part.WriteByte(CByte(b))
                            If prev = &HFF AndAlso b = &HD9 Then
                                inPart = False
                                Dim e As New PartReadyEventArgs
                                ' ToArray copies the bytes, so the handler owns its array while
                                ' part is reused for the next picture.
                                e.Part = part.ToArray
                                ' The handler runs on the reader thread, so reading waits until it
                                ' returns. Its exceptions are swallowed so that reading goes on.
                                Try
                                    RaiseEvent PartReady(Me, e)
                                Catch ex As Exception
                                End Try
                                prev = -1
                                Continue For
                            End If
                            ' A part past 8,388,608 bytes is thrown away, and the scan waits for
                            ' the next FF D8.
                            If part.Length > MAX_PART Then
                                inPart = False
                                part.SetLength(0)
                            End If
                        End If
                        prev = b
                    Next
                End While
            Catch ex As Exception
            Finally
                ' Runs however the loop ends, including on a read error from a closed stream, so
                ' StartProcessing can start again.
                _reading = False
            End Try
        End Sub

    End Class

End Namespace

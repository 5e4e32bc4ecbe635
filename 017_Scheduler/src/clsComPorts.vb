' Keeps a table of open serial ports keyed by port number, each entry holding its SerialPort,
' callback script and function, a terminator and a receive buffer. OpenComPort parses the settings
' string, opens the port and wires its DataReceived event before recording the entry. Send and
' RTS/DTR calls find the entry through GetPort, which logs when the number is not open. Received
' text is either cut at each terminator, with any unfinished tail kept for the next event, or
' passed on whole; each piece goes to TriggerRunScript.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Text

''' <summary>
''' Serial ports that scripts open through the API (OpenComPort, SendToComPort…). A port is named
''' by its number: COM&lt;n&gt; on Windows, /dev/ttyS&lt;n-1&gt; elsewhere. Received data is handed to a
''' script function (cb_script, cb_func): with mode 0 one call per line ended by term (without
''' term), with mode 1 one call per piece of data as it arrives; any other mode calls nothing.
''' </summary>
Friend Class clsComPorts

    ''' <summary>
    ''' One open port; in mode 0, Buffer holds the text received since the last terminator.
    ''' </summary>
    Private Class OpenPort
        Public Number As Integer
        Public Port As SerialPort
        Public Mode As Integer
        Public Script As String = ""
        Public Func As String = ""
        Public Term As String = vbCrLf
        Public Buffer As New StringBuilder
    End Class

    ''' <summary>
    ''' Keyed by port number, so each number has at most one open entry; every access takes a lock
    ''' on the dictionary itself.
    ''' </summary>
    Private ReadOnly mPorts As New Dictionary(Of Integer, OpenPort)

    ''' <summary>
    ''' Numbers are 1-based: port 1 gives COM1 on Windows and /dev/ttyS0 on Unix or macOS.
    ''' </summary>
    Friend Shared Function PortName(ByVal port As Integer) As String
        If Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX Then
            Return "/dev/ttyS" & (port - 1).ToString
        End If
        Return "COM" & port.ToString
    End Function

    ''' <summary>
    ''' Opens the port with Config "baud,parity,data bits,stop bits" (e.g. "9600,n,8,1"; parity
    ''' n/e/o/m/s, stop bits 1, 1.5 or 2). An open port of that number is closed first. Returns ""
    ''' when the port is open, else the reason.
    ''' </summary>
    Public Function OpenComPort(ByVal port As Integer, ByVal Config As String, ByVal mode As Integer, ByVal cb_script As String, ByVal cb_func As String, ByVal term As String) As String
        ' A number below 1 is refused before any open port is closed.
        If port < 1 Then Return "Invalid port number " & port.ToString
        ' Reopening a number closes the old port first, so its handler and buffered text go with
        ' it.
        CloseComPort(port)
        Dim sp As SerialPort
        Try
            sp = New SerialPort(PortName(port))
            ' Empty or missing fields keep the SerialPort defaults. "9600,e,7,1" gives 9600 baud,
            ' even parity, 7 data bits and one stop bit. A non-numeric baud or data-bits field
            ' throws in CInt, and the Catch returns that as the reason.
            Dim f() As String = Split(If(Config, ""), ",")
            If f.Length > 0 AndAlso f(0).Trim <> "" Then sp.BaudRate = CInt(f(0).Trim)
            If f.Length > 1 AndAlso f(1).Trim <> "" Then
                ' Only the first letter counts, so "even" and "E" both give Even; any other letter
                ' gives None.
                Select Case f(1).Trim.ToLower.Substring(0, 1)
                    Case "e" : sp.Parity = Parity.Even
                    Case "o" : sp.Parity = Parity.Odd
                    Case "m" : sp.Parity = Parity.Mark
                    Case "s" : sp.Parity = Parity.Space
                    Case Else : sp.Parity = Parity.None
                End Select
            End If
            If f.Length > 2 AndAlso f(2).Trim <> "" Then sp.DataBits = CInt(f(2).Trim)
            If f.Length > 3 AndAlso f(3).Trim <> "" Then
                Select Case f(3).Trim
                    Case "2" : sp.StopBits = StopBits.Two
                    Case "1.5" : sp.StopBits = StopBits.OnePointFive
                    Case Else : sp.StopBits = StopBits.One
                End Select
            End If
            sp.Encoding = Encoding.GetEncoding(28591) ' bytes 0-255 unchanged
            sp.Open()
        Catch ex As Exception
            Return "Error opening " & PortName(port) & ": " & ex.Message
        End Try
        Dim op As New OpenPort
        op.Number = port
        op.Port = sp
        op.Mode = mode
        op.Script = If(cb_script, "")
        op.Func = If(cb_func, "")
        If Not String.IsNullOrEmpty(term) Then op.Term = term
        ' The lambda captures op, so each event hands DataReceived this port's entry without
        ' looking it up in mPorts.
        AddHandler sp.DataReceived, Sub(sender As Object, e As SerialDataReceivedEventArgs) DataReceived(op)
        SyncLock mPorts
            mPorts(port) = op
        End SyncLock
        Return ""
    End Function

    Public Sub CloseComPort(ByVal port As Integer)
        Dim op As OpenPort = Nothing
        SyncLock mPorts
            ' The entry is removed under the lock but closed outside it. A failing Close is
            ' ignored, so the number is freed either way.
            If mPorts.TryGetValue(port, op) Then mPorts.Remove(port)
        End SyncLock
        If op Is Nothing Then Exit Sub
        Try
            op.Port.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CloseAll()
        Dim nums As List(Of Integer)
        SyncLock mPorts
            ' The keys are copied first because CloseComPort removes entries, which would
            ' otherwise change the dictionary while it is being walked.
            nums = New List(Of Integer)(mPorts.Keys)
        End SyncLock
        For Each n As Integer In nums
            CloseComPort(n)
        Next
    End Sub

    Private Function GetPort(ByVal port As Integer) As OpenPort
        Dim op As OpenPort = Nothing
        SyncLock mPorts
            mPorts.TryGetValue(port, op)
        End SyncLock
        If op Is Nothing Then WriteMon("Error", "COM port " & port.ToString & " is not open.")
        Return op
    End Function

    Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String)
        Dim op As OpenPort = GetPort(port)
        If op Is Nothing OrElse str1 Is Nothing Then Exit Sub
        Try
            op.Port.Write(str1)
        Catch ex As Exception
            WriteMon("Error", "Sending to COM port " & port.ToString & ": " & ex.Message)
        End Try
    End Sub

    Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data As Byte())
        Dim op As OpenPort = GetPort(port)
        If op Is Nothing OrElse Data Is Nothing Then Exit Sub
        Try
            op.Port.Write(Data, 0, Data.Length)
        Catch ex As Exception
            WriteMon("Error", "Sending to COM port " & port.ToString & ": " & ex.Message)
        End Try
    End Sub

    Public Sub SetComPortRTSDTR(ByVal port As Integer, ByVal rtsval As Boolean, ByVal dtrval As Boolean)
        Dim op As OpenPort = GetPort(port)
        If op Is Nothing Then Exit Sub
        Try
            op.Port.RtsEnable = rtsval
            op.Port.DtrEnable = dtrval
        Catch ex As Exception
            WriteMon("Error", "Setting RTS/DTR of COM port " & port.ToString & ": " & ex.Message)
        End Try
    End Sub

    Private Sub DataReceived(ByVal op As OpenPort)
        Dim s As String
        Try
            s = op.Port.ReadExisting()
        Catch ex As Exception
            Exit Sub
        End Try
        If String.IsNullOrEmpty(s) Then Exit Sub
        ' ReadExisting has already run, so data arriving for a port with no script is read and
        ' dropped.
        If op.Script = "" Then Exit Sub
        Select Case op.Mode
            Case 0
                Dim lines As New List(Of String)
                SyncLock op.Buffer
                    op.Buffer.Append(s)
                    Dim all As String = op.Buffer.ToString
                    ' The whole buffer is searched, so a terminator split across two reads still
                    ' matches. With Term CR LF and buffer "ab\r\ncd\r\nef", "ab" and "cd" come out
                    ' and "ef" stays buffered.
                    Dim i As Integer = all.IndexOf(op.Term, StringComparison.Ordinal)
                    While i >= 0
                        lines.Add(all.Substring(0, i))
                        all = all.Substring(i + op.Term.Length)
                        i = all.IndexOf(op.Term, StringComparison.Ordinal)
                    End While
                    op.Buffer.Clear()
                    op.Buffer.Append(all)
                End SyncLock
                ' Scripts run after the buffer lock is released, so a slow script does not block
                ' buffering of the next read.
                For Each l As String In lines
                    CallScript(op, l)
                Next
            Case 1
                CallScript(op, s)
        End Select
    End Sub

    Private Sub CallScript(ByVal op As OpenPort, ByVal data As String)
        Try
            ' An empty function name falls back to Main. The script receives "COM" plus the port
            ' number and the received text.
            Dim func As String = If(op.Func = "", "Main", op.Func)
            TriggerRunScript(op.Script, False, 0, "", False, "COM" & op.Number.ToString, "", -1, func, data, 0, True)
        Catch ex As Exception
            WriteMon("Error", "Running " & op.Script & " for data from COM port " & op.Number.ToString & ": " & ex.Message)
        End Try
    End Sub

End Class

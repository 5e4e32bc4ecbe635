Imports System
Imports System.Data
Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Raised when a serial port operation fails.
''' </summary>
Friend Class CommException
    Inherits ApplicationException

    Public Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub
End Class

''' <summary>
''' Supplies a object for low level serial port control.
''' </summary>
Friend Class ClsSerialPort
    ''' <summary>
    ''' With Declare Auto, strings are marshalled as Unicode on Windows NT-based systems, so the W
    ''' entry points are called.
    ''' </summary>
    Declare Auto Function CreateFile Lib "kernel32.dll" Alias "CreateFile" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Declare Auto Function GetCommState Lib "kernel32.dll" Alias "GetCommState" (ByVal nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    Declare Auto Function SetCommState Lib "kernel32.dll" Alias "SetCommState" (ByVal nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    Declare Auto Function GetCommTimeouts Lib "kernel32.dll" Alias "GetCommTimeouts" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    Declare Auto Function SetCommTimeouts Lib "kernel32.dll" Alias "SetCommTimeouts" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    Declare Auto Function WriteFile Lib "kernel32.dll" Alias "WriteFile" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Declare Auto Function ReadFile Lib "kernel32.dll" Alias "ReadFile" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Declare Auto Function CloseHandle Lib "kernel32.dll" Alias "CloseHandle" (ByVal hObject As IntPtr) As Boolean

    Public ReadBufferSize As Integer
    ''' <summary>
    ''' The framework's serial port that does the work (the kernel32 calls above exist on Windows only).
    ''' </summary>
    Private mPort As System.IO.Ports.SerialPort


    ''' <summary>
    ''' These hex literals are stored in signed Integers. Only the bit pattern matters to the API,
    ''' so GENERIC_READ and MAXDWORD hold negative values.
    ''' </summary>
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Integer = 3
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const NOPARITY As Integer = 0
    Public Const ONESTOPBIT As Integer = 0
    Public Const MAXDWORD As Integer = &HFFFFFFFF
    Private hSerialPort As IntPtr
    ' returned file handle
    Private Success As Boolean         ' returned by API calls
    Private MyDCB As DCB
    Private MyCommTimeouts As COMMTIMEOUTS
    Private BytesWritten As Integer
    Private BytesRead As Integer
    Private RBytesWritten As Integer
    Private RBytesRead As Integer
    Private Buffer() As Byte
    Public RBuffer As Byte() = New Byte(0) {}
    Public PortName As String
    Private oEncoder As New System.Text.ASCIIEncoding()
    Private oEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
    Private Enum Lines As Integer
        ''' <summary>
        ''' These values match the Win32 EscapeCommFunction codes, such as SETRTS = 3 and CLRDTR =
        ''' 6.
        ''' </summary>
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum
    ' DCB structure
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure DCB
        ''' <summary>
        ''' Field order and sizes must match the Win32 DCB layout exactly. fBitFields packs the
        ''' flow-control and other flags into one 32-bit value.
        ''' </summary>
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public fBitFields As Integer
        Public wReserved As Short
        Public XonLim As Short
        Public XoffLim As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public wReserved1 As Short
    End Structure
    ' TimeOuts structure
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure COMMTIMEOUTS
        ''' <summary>
        ''' The field order must match the Win32 COMMTIMEOUTS structure. Multiplier comes before
        ''' constant for both read and write.
        ''' </summary>
        Public ReadIntervalTimeout As Integer
        Public ReadTotalTimeoutMultiplier As Integer
        Public ReadTotalTimeoutConstant As Integer
        Public WriteTotalTimeoutMultiplier As Integer
        Public WriteTotalTimeoutConstant As Integer
    End Structure
    Public Port As Integer = 1    ' Communications Port
    Public BaudRate As Integer = 9600   ' Baud Rate
    Public DataBits As Byte = 8         ' Data Bits
    ' Parity Setting
    Enum DataParity
        ''' <summary>
        ''' These values follow Win32 parity numbering, so they can be copied directly into the DCB
        ''' Parity byte.
        ''' </summary>
        Parity_None = 0
        Pariti_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum
    Public Parity As DataParity = DataParity.Parity_None
    ' StopBits Value
    Enum StopBitsValues
        ''' <summary>
        ''' These values follow Win32 stop-bit numbering: 0 is one bit, 1 is one and a half bits, 2
        ''' is two bits.
        ''' </summary>
        OneStopBit = 0
        OneAndOneHalfStopBits = 1
        TwoStopBits = 2
    End Enum
    Public StopBits As StopBitsValues = StopBitsValues.OneStopBit
    ''' <summary>
    ''' When every time-out is left at 0, Win32 applies no time-outs. ReadFile then waits until all
    ''' requested bytes have arrived.
    ''' </summary>
    Public ReadIntervalTimeout As Integer = 0           ' Read Interval Timeout
    Public ReadTotalTimeoutConstant As Integer = 0      ' Timeout Settings
    Public ReadTotalTimeoutMultiplier As Integer = 0
    Public WriteTotalTimeoutConstant As Integer = 0
    Public WriteTotalTimeoutMultiplier As Integer = 0
    Public IsOpen As Boolean            ' Port State
    Public Sub OpenPort(port As Integer)
        'OpenPort
        Me.Port = port
        Open()
    End Sub
    ' Open the Serial Port
    Public Sub Open()
        ' COMn on Windows; elsewhere the n-th serial device, /dev/ttyS(n-1) (a USB stick or a
        ' pseudo-terminal can be linked there).
        If System.IO.Path.DirectorySeparatorChar = "\"c Then
            PortName = "COM" & Port.ToString
        Else
            PortName = "/dev/ttyS" & (Port - 1).ToString
        End If
        Try
            mPort = New System.IO.Ports.SerialPort(PortName, Me.BaudRate, CType(Me.Parity, System.IO.Ports.Parity), Me.DataBits, CType(IIf(Me.StopBits = StopBitsValues.TwoStopBits, System.IO.Ports.StopBits.Two, IIf(Me.StopBits = StopBitsValues.OneAndOneHalfStopBits, System.IO.Ports.StopBits.OnePointFive, System.IO.Ports.StopBits.One)), System.IO.Ports.StopBits))
            ' A read returns what has arrived after ReadTotalTimeoutConstant ms at most (the
            ' receive loop polls with 10 ms); 0 or less waits as long as it takes.
            If Me.ReadTotalTimeoutConstant > 0 Then mPort.ReadTimeout = Me.ReadTotalTimeoutConstant
            If Me.WriteTotalTimeoutConstant > 0 Then mPort.WriteTimeout = Me.WriteTotalTimeoutConstant
            mPort.Open()
        Catch ex As Exception
            mPort = Nothing
            Throw New CommException("Unable to open " & PortName & ": " & ex.Message)
        End Try
        IsOpen = True
    End Sub
    Public Property DiscardNull() As Boolean
        ' This is not applicable for this version of Serial Port control
        Get
        End Get
        Set(Value As Boolean)
        End Set
    End Property
    Public Property Handshake() As Integer
        ' This is not applicable for this version of Serial Port control
        Get
        End Get
        Set(Value As Integer)
        End Set
    End Property
    Public Property Encoding() As Encoding
        ' This is not applicable for this version of Serial Port control
        Get
            ' This getter always returns Nothing. String writes always use code page 1252 through
            ' oEnc, whatever is assigned here.
            Encoding = Nothing
        End Get
        Set(Value As Encoding)
        End Set
    End Property
    Public Property ReceivedBytesThreshold() As Integer
        ' This is not applicable for this version of Serial Port control
        Get
        End Get
        Set(Value As Integer)
        End Set
    End Property
    ' *****************************************************************
    ' Write Overloads
    ' *****************************************************************
    Public Sub Write(ByRef data As String)
        ' Code page 1252 produces one byte per character, so the buffer length equals the string
        ' length.
        Buffer = oEnc.GetBytes(data)
        Write(Buffer)
    End Sub
    Public Sub Write(ByRef data() As Byte, ByVal offset As Integer, ByVal count As Integer)
        ' Write to the Serial Port
        If mPort Is Nothing Then Throw New CommException("Unable to write to COM port")
        mPort.Write(data, offset, count)
    End Sub
    Public Sub Write(ByRef data() As Byte)
        ' Write to the Serial Port
        If mPort Is Nothing Then Throw New CommException("Unable to write to COM port")
        mPort.Write(data, 0, data.Length)
    End Sub
    ' *****************************************************************
    ' Read Function
    ' *****************************************************************
    Public Function ReadData(ByVal bytes_to_read As Integer) As Integer
        Try
            ' The buffer is sized to the request. For example, a request of 0 gives an empty
            ' array.
            ReDim RBuffer(bytes_to_read - 1)
            RBytesRead = 0
            If mPort IsNot Nothing AndAlso bytes_to_read > 0 Then RBytesRead = mPort.Read(RBuffer, 0, bytes_to_read)
            If (RBytesRead > 0) Then
                ' The buffer is shrunk to the bytes actually read: asking for 10 and receiving 4
                ' leaves RBuffer with 4 elements. When nothing arrives, it keeps the full
                ' requested length.
                ReDim Preserve RBuffer(RBytesRead - 1)
            End If
        Catch ex As Exception
        End Try
        ' ReadFile zeroes the count before reading, so a read that gets no data returns 0. The
        ' Success flag is not checked.
        Return RBytesRead
    End Function
    ' *****************************************************************
    ' Close Method
    ' *****************************************************************
    Public Sub Close()
        ' Close the Serial Port
        Try
            ' Close the serial port.
            If mPort IsNot Nothing Then mPort.Close()
            IsOpen = False
        Catch ex As Exception
        End Try
    End Sub

    ' *****************************************************************
    ' The following code is mapped to standard Serial Port control
    ' *****************************************************************
    <DllImportAttribute("kernel32.dll", EntryPoint:="EscapeCommFunction")>
    Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Codes 3 and 4 are the Win32 SETRTS and CLRRTS functions, the same values as Lines.SetRts and
    ''' Lines.ClearRts. The result of the call is ignored.
    ''' </summary>
    Public WriteOnly Property RtsEnable() As Boolean
        Set(value As Boolean)
            If mPort IsNot Nothing Then mPort.RtsEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Codes 5 and 6 are the Win32 SETDTR and CLRDTR functions, the same values as Lines.SetDtr and
    ''' Lines.ClearDtr. The result of the call is ignored.
    ''' </summary>
    Public WriteOnly Property DtrEnable() As Boolean
        Set(value As Boolean)
            If mPort IsNot Nothing Then mPort.DtrEnable = value
        End Set
    End Property
End Class

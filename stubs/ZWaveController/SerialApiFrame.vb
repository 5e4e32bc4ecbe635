' Stand-in for the framing of a Z-Wave controller's serial API, as the controller puts it on the
' wire: SOF (01), length (the bytes after it, checksum included), type (00 request, 01 response),
' function id, data, checksum (FF xor every byte from the length to the last data byte). Single
' bytes 06/15/18 are ACK/NAK/CAN.

Public NotInheritable Class SerialApiFrame

    Public Const SOF As Byte = &H1
    Public Const ACK As Byte = &H6
    Public Const NAK As Byte = &H15
    Public Const CAN As Byte = &H18
    Public Const REQUEST As Byte = &H0
    Public Const RESPONSE As Byte = &H1

    Public ReadOnly FrameType As Byte
    Public ReadOnly FunctionId As Byte
    Public ReadOnly Data As Byte()

    Public Sub New(ByVal frameType As Byte, ByVal functionId As Byte, ByVal data As Byte())
        Me.FrameType = frameType
        Me.FunctionId = functionId
        If data Is Nothing Then data = New Byte() {}
        Me.Data = data
    End Sub

    ''' <summary>
    ''' The frame as bytes on the wire: SOF, length, type, function, data, checksum.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Dim b(Data.Length + 4) As Byte
        b(0) = SOF
        b(1) = CByte(Data.Length + 3)
        b(2) = FrameType
        b(3) = FunctionId
        Array.Copy(Data, 0, b, 4, Data.Length)
        b(b.Length - 1) = Checksum(b, 1, b.Length - 2)
        Return b
    End Function

    ''' <summary>
    ''' FF xor the bytes buf(first) to buf(last).
    ''' </summary>
    Public Shared Function Checksum(ByVal buf As Byte(), ByVal first As Integer, ByVal last As Integer) As Byte
        Dim ck As Byte = &HFF
        For i As Integer = first To last
            ck = ck Xor buf(i)
        Next
        Return ck
    End Function

    Public Shared Function Hex(ByVal b As Byte()) As String
        If b Is Nothing Then Return ""
        Return BitConverter.ToString(b).Replace("-", " ")
    End Function

    Public Overrides Function ToString() As String
        Return If(FrameType = REQUEST, "REQ ", "RES ") & FunctionId.ToString("X2") & " " & Hex(Data)
    End Function

End Class

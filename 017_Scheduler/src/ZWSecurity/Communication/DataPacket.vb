' Holds a byte payload with a fill index, alongside a sequence number and timestamp. The empty
' constructor allocates a fixed buffer that AddPayload fills from index zero; once it is full,
' AddPayload returns False and does not grow the buffer. The array constructor stores the caller's
' array itself as the buffer and counts it as already full. Equality and hashing look only at the
' filled bytes and ignore the sequence number and timestamp.
Option Strict On

Imports System
Imports System.Text

Namespace ZWSecurity.Communication
Public Class DataPacket
    ''' <summary>
    ''' Capacity applies only to the parameterless constructor; a packet built from an array has
    ''' that array's length instead.
    ''' </summary>
    Private Const BUFFER_SIZE As Int32 = 100

    Private m_timestamp As DateTime
    Private buffer As Byte()
    ''' <summary>
    ''' Count of filled bytes and also the next write position; GetPayload, Length, ToString,
    ''' equality and hashing all stop here.
    ''' </summary>
    Private idx As Integer = 0
    Private m_sequenceNumber As Byte

    Public Sub New()
        buffer = New Byte(BUFFER_SIZE - 1) {}
    End Sub

    Public Sub New(ByVal payload As Byte())
        If payload Is Nothing Then
            Throw New ArgumentNullException("payload")
        End If
        buffer = payload
        idx = payload.Length
    End Sub

    Public Function AddPayload(ByVal data As Byte) As Boolean
        ' Verify idx within buffer boundaries.
        If idx + 1 > buffer.Length Then
            Return False
        End If

        buffer(idx) = data
        idx += 1
        Return True
    End Function
	
    Public Function AddPayload(ByVal payload As Byte()) As Boolean
        If payload Is Nothing Then
            Throw New ArgumentNullException("payload")
        End If

        ' Verify idx within buffer boundaries.
        If idx + payload.Length > buffer.Length Then
            Return False
        End If

        payload.CopyTo(buffer, idx)
        idx += CByte(payload.Length)
        Return True
    End Function

    Public Function GetPayload() As Byte()
        ' Returns a copy of just the filled part, so callers cannot alter the buffer through it;
        ' when idx is 0 this is an empty array.
        Dim data As Byte() = New Byte(idx - 1) {}
        Array.Copy(buffer, 0, data, 0, idx)
        Return data
    End Function

    Public ReadOnly Property Length As Integer
        Get
            Return idx
        End Get
    End Property

    Public Property SequenceNumber As Byte
        Get
            Return m_sequenceNumber
        End Get
        Set(ByVal value As Byte)
            m_sequenceNumber = value
        End Set
    End Property

    Public Property Timestamp As DateTime
        Get
            Return m_timestamp
        End Get
        Set(ByVal value As DateTime)
            m_timestamp = value
        End Set
    End Property

    Public Overrides Function ToString() As String

        ' Writes each filled byte in decimal followed by a space, so bytes 1 and 255 give "1 255
        ' ".
        Dim buf As New StringBuilder(BUFFER_SIZE)

        Dim i As Integer
        For i = 0 To idx - 1
            buf.Append(buffer(i))
            buf.Append(" "c)
        Next

        Return buf.ToString()
    End Function

    Public Shared Operator =(ByVal dp1 As DataPacket, ByVal dp2 As DataPacket) As Boolean
        Dim i As Integer

        ' A Nothing operand fails the TypeOf test, so the result is False whenever either side is
        ' Nothing, including when both are.
        If TypeOf dp1 IsNot DataPacket OrElse TypeOf dp2 IsNot DataPacket Then
            Return False
        End If

        If dp1.Length <> dp2.Length Then
            Return False
        End If


        ' Buffer capacities may differ; only the filled prefix is compared.
        For i = 0 To dp1.Length - 1
            If dp1.buffer(i) <> dp2.buffer(i) Then
                Return False
            End If
        Next

        Return True
    End Operator

    Public Shared Operator <>(ByVal dp1 As DataPacket, ByVal dp2 As DataPacket) As Boolean
        Return Not (dp1 = dp2)
    End Operator

    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        If TypeOf obj IsNot DataPacket Then
            Return False
        End If

        Return Me = DirectCast(obj, DataPacket)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Built from the filled bytes only, matching the equality test.
        Dim h As Long = idx
        Dim i As Integer
        For i = 0 To idx - 1
            ' The mask keeps h below 2^31, so CInt cannot overflow and h*31 stays within a Long.
            ' For bytes {1,2}: h starts at 2, becomes 63, then 1955.
            h = ((h * 31) + buffer(i)) And &H7FFFFFFFL
        Next
        Return CInt(h)
    End Function
End Class

End Namespace

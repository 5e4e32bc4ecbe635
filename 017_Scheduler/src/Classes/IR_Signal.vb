' Serializable record of one infrared signal: its interface, location, device, button and default
' zone. The raw signal is held as bytes and exposed either directly or as ASCII text.
Namespace Classes
    <Serializable()> _
    Public Class IR_Signal
        Public IR_Interface As String = ""
        Public IR_Location As Integer = -1
        Public IR_Device As String = ""
        Public IR_Button As String = ""
        Public IR_Default_Zone As Integer = -1


        Private mvarData As Byte()      'local copy

        ''' <summary>
        ''' Nothing, empty or whitespace-only text clears the data, and the getter returns "" when
        ''' there is no data. Other text is ASCII-encoded, which turns non-ASCII characters into
        ''' "?".
        ''' </summary>
        Public Property DataString() As String
            Get
                If mvarData Is Nothing Then Return ""
                If mvarData.Length < 1 Then Return ""
                Return System.Text.ASCIIEncoding.ASCII.GetString(mvarData)
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    mvarData = Nothing
                    Exit Property
                End If

                If String.IsNullOrEmpty(value.Trim) Then
                    mvarData = Nothing
                    Exit Property
                End If

                Dim byteArray As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(value)


                mvarData = byteArray
            End Set
        End Property
        ''' <summary>
        ''' Stores and returns the array itself; no copy is made here.
        ''' </summary>
        Public Property DataBytes() As Byte()
            Get
                Return (mvarData)
            End Get
            Set(ByVal value As Byte())
                mvarData = value
            End Set
        End Property
    End Class
End Namespace

' Value type holding a bias, plus standard and daylight names as byte buffers with their
' SYSTEMTIME dates and biases.
Namespace Classes
    Public Structure TIME_ZONE_INFORMATION
        Public bias As Integer
        <VBFixedArray(63)>
        Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Integer
        <VBFixedArray(63)>
        Public DaylightName() As Byte
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Integer
        ''' <summary>
        ''' The structure's arrays start as Nothing. ReDim(63) gives each one 64 elements, matching
        ''' the VBFixedArray bounds, before the names are written.
        ''' </summary>
        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure
End Namespace

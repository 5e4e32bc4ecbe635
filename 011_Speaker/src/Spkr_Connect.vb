Namespace CAPI2

    ''' <summary>
    ''' The stored form of the speaker's connection password (Speaker.ini, written by SaveSettings and
    ''' read by RestoreInstance). EReal gives the first (V1) form: the password marked with the
    ''' "CLIENT" prefix, not encrypted; DReal takes the prefix off again. RestoreInstance tells this
    ''' form from the encrypted V2 form by that prefix.
    ''' </summary>
    Public Class Spkr_Connect

        Private Const PREFIX As String = "CLIENT"

        Public Sub New()
        End Sub

        Public Shared Function EReal(ByVal pw As String) As String
            If pw Is Nothing Then pw = ""
            Return PREFIX & pw
        End Function

        ''' <summary>
        ''' The password from its V1 form; text without the prefix is returned unchanged.
        ''' </summary>
        Public Shared Function DReal(ByVal s As String) As String
            If s Is Nothing Then Return ""
            If s.ToUpper.StartsWith(PREFIX) Then
                Return s.Substring(PREFIX.Length)
            End If
            Return s
        End Function

    End Class

End Namespace

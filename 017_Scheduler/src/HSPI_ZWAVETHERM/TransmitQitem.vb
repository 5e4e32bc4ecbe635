' Holds one queued outgoing command as raw bytes plus a count, a wait flag and a function
' identifier, and renders the bytes as text.
Imports Zensys.ZWave
Imports Scheduler.HSPI_ZWAVETHERM

Namespace HSPI_ZWAVETHERM
Public Class TransmitQitem
    Public Command() As Byte
    Public Count As Integer
    Public wait As Boolean
    Public func_ID As Byte


    ''' <summary>
    ''' Hex is unpadded, so {1, 10, 255} gives 1-A-FF.
    ''' </summary>
    Public Function Command_As_String() As String
        Dim s As String = ""
        Dim i As Integer

        If Command Is Nothing Then Return ""
        For i = 0 To Command.Length - 1
            If String.IsNullOrEmpty(s) Then
                s = Hex(Command(i))
            Else
                s = s & "-" & Hex(Command(i))
            End If
        Next
        Return s
    End Function
End Class
End Namespace

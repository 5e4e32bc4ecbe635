' Turns a frame's byte array into a readable dash-separated hex string, with fixed text for a
' missing or empty frame.
Imports System.IO.Ports
Imports ZWaveLib
Imports BravoBexAPI
Imports Scheduler.clsDeviceEnumeration
Imports System.Net.Sockets
Imports System.Management

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject


    Private Function ApplicationCommandHandler_Cooper_String(ByRef frame() As Byte) As String
        'A large kludge to get the Cooper CT30 working
        If frame Is Nothing Then Return "(nothing)"
        If frame.Length < 1 Then Return "(empty)"
        Dim frame_string As String = ""
        For i = 0 To frame.Length - 1
            ' Hex never returns a blank, so only the first byte takes this branch; bytes are not
            ' zero-padded, so {1, 10, 255} gives "1-A-FF".
            If frame_string.Trim = "" Then
                frame_string = Hex(frame(i))
            Else
                frame_string &= "-" & Hex(frame(i))
            End If

        Next
        Return frame_string
    End Function


End Class

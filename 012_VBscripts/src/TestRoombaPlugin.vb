' Entry script that splits its parameter string on "|" into parm and then reads the plain status
' of the device named "BLRoombaWifi Roomba".
Option Strict On
Option Explicit On
Imports System
Imports System.Math
Imports System.Data.SQLite
Imports HomeSeerAPI
Public Class TestRoombaPlugin

    Sub Main(ByVal Parms As Object)

        Dim parm() As String = New String(10) {}
        parm(0) = ""

        If Parms.ToString.Contains("|") Then
            ' Split replaces the eleven-slot array, so parm then has exactly one entry per piece.
            parm = Parms.ToString.Split(CChar("|"))
        Else
            parm(0) = Parms.ToString
        End If

        Dim devStatus As String = hs.CAPIGetStatus(hs.GetDeviceRefByName("BLRoombaWifi Roomba")).Status

    End Sub
End Class

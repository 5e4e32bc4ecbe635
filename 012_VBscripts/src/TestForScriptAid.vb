' Entry script that splits its parameter string on "|" into parm and then reads the HTML status of
' the device named "Office Desk".
Option Strict On
Option Explicit On
Imports System
Imports System.Math
Imports System.Data.SQLite
Imports HomeSeerAPI
Public Class TestForScriptAid

    Sub Main(ByVal Parms As Object)
        Dim parm() As String = New String(10) {}
        Dim response As String
        parm(0) = ""


        If Parms.ToString.Contains("|") Then
            ' Split replaces the eleven-slot array, so parm then has exactly one entry per piece.
            parm = Parms.ToString.Split(CChar("|"))
        Else
            parm(0) = Parms.ToString
        End If
        response = hs.CAPIGetStatus(hs.GetDeviceRefByName("Office Desk")).StatusHTML

    End Sub
End Class

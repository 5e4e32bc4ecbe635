' Entry script that splits its parameter string on "|" into parm, then creates a new, empty
' PollResultInfo from the plug-in API.
Option Strict On
Option Explicit On
Imports System
Imports System.Math
Imports System.Data.SQLite
Imports HomeSeerAPI
Public Class TryPoll

    Sub Main(ByVal Parms As Object)

        Dim parm() As String = New String(10) {}
        parm(0) = ""


        If Parms.ToString.Contains("|") Then
            parm = Parms.ToString.Split(CChar("|"))
        Else
            parm(0) = Parms.ToString
        End If

        Dim ReturnInfo As IPlugInAPI.PollResultInfo = New IPlugInAPI.PollResultInfo

    End Sub
End Class

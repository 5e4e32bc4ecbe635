Imports System.Text

''' <summary>
''' The grammar text of a phone line's voice commands: turns one command ("+yes ?please",
''' "(turn|switch) on the light") into SAPI-XML rules with the command's rule ID (Cmd2VrStrList).
''' </summary>
Public Class cCmd2VrStr

    ''' <summary>The rules of one command: its top-level rule and the rules that rule refers to.</summary>
    Public Class VrStrWordsList
        Public lChoicesStr As String = ""
        Public lAudioFilesStr As String = ""
    End Class

    ''' <summary>
    ''' The rules of a command with rule ID ID; sPrefix is put before the command words. Returns
    ''' empty rules for an empty or unbalanced command.
    ''' </summary>
    Public Shared Function Cmd2VrStrList(ByVal cmd As String, ByVal bTopLevel As Boolean, ByVal sPrefix As String, ByVal bKeepCase As Boolean, ByVal ID As Integer) As VrStrWordsList
        Dim r As New VrStrWordsList
        Dim rules As New StringBuilder
        Dim names As String = ""
        Dim c As String = (If(sPrefix, "") & " " & If(cmd, "")).Trim
        If Not bKeepCase Then c = c.ToLower
        If c = "" Then Return r
        r.lChoicesStr = ConvertVcmdToRule(c, ID, rules, names)
        r.lAudioFilesStr = names & rules.ToString
        Return r
    End Function

End Class

'This handles all things concerning motiontriggered slide shows. Will also have the call back function to update the sendtotablet settings

Public Class ShowSlides
    Public Sub Main(ByVal Parms As Object)
        Dim aString(10) As String
        aString(0) = ""     'initializes the variable
        If Parms.ToString.Contains("|") Then
            aString = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            aString(0) = Parms.ToString
        End If
        ' Whatever Parms holds, every call asks SendToTablet.vb for "Slides".
        hs.RunScriptFunc("SendToTablet.vb", "Main", "Slides", True, True)
    End Sub
End Class

''' <summary>
''' Gives callers a console-style WriteLine that passes each line to WriteMon under the "PCI"
''' heading.
''' </summary>
Public Class my_console

    Public Sub WriteLine(txt As String)
        WriteMon("PCI", txt, "")
    End Sub

End Class

Imports HomeSeerAPI
Imports Scheduler
Imports System.Data.SQLite

Public Class newscriptname
    ' A class is just a way of grouping related commands and event together so they will have access to any data and routines
    ' it is not necessary to have a class. If you just need to execute some VB when a device changes just write the VB and
    ' save it.
    '
    Public Sub Main(Parms As Object)
        ' The Sub Main... Rename it to be descriptive of what your script is doing (Try to keep the name a single word)
        ' The name of the script is the name of the method. So to get a decent script name try not to have more than
        ' one sub in the class. The name of the Class does not matter (since we are not making any instances of the class)
        ' Check parms.type (it can be string or string-array) and convert to string-array if it is what it says it is.
        Dim text(15) As String
        ' A Parms of Nothing throws here before either branch runs.
        If Parms.GetType().ToString = "System.String" Then
            text(0) = ""
            If Parms.ToString.Contains("|") Then
                ' Split replaces the 16-slot array, so its length is the pipe count plus one;
                ' "a|b" gives two entries.
                text = Parms.ToString.Split(Convert.ToChar("|"))
            Else
                text(0) = Parms.ToString
            End If
        Else
            ' Any type other than String or a string array makes this cast throw.
            text = CType(Parms, String())
        End If
    End Sub

End Class

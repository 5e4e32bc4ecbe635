''' <summary>
''' Pairs a DevList string with a Short DevIndex, starting at empty and zero.
''' </summary>
Friend Class IFrameData
    Public DevList As String
    Public DevIndex As Short
   
	Public Sub New ()
       
		DevList = ""
		DevIndex = 0
	End Sub
End Class

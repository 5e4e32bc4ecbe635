' Pairs a host string with an instance string, both starting empty.
#Region "Class HostItem"
Friend Class HostItem

    Public host As String = ""
    Public instance As String = ""

End Class

#End Region

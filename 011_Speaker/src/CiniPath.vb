''' <summary>
''' Path helper for CiniFile (shared with 003_IxteNor): the callers build paths with "\", which is
''' turned into the separator of the system the program runs on.
''' </summary>
Module CiniPath

    Function FixPath(ByVal path As String) As String
        If path Is Nothing Then Return ""
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

End Module

''' <summary>
''' AddNBSP as some pages call it (Web_UI_Util_Post.AddNBSP); it is Web_UI_Util.AddNBSP.
''' </summary>
Partial Module Web_UI_Util_Post

    Public Function AddNBSP(ByVal count As Integer) As String
        Return Web_UI_Util.AddNBSP(count)
    End Function

End Module

Namespace Classes
    Friend Class clsString
        ' **************************************
        ' * Class for working with strings.
        ' * Can be used to Append, Insert or delete from a string much more effeciently than using
        ' * the default string handling.
        ' **************************************
        Private m_arrString As New System.Text.StringBuilder

        Public Sub Reset()
            m_arrString.Length = 0
        End Sub
        Public Sub Empty()
            m_arrString.Length = 0
        End Sub
        Public ReadOnly Property value() As String
            Get
                Dim strReturn As String = m_arrString.ToString

                Return (strReturn)
            End Get
        End Property
        Public Sub Add(ByVal strValue As String)
            Me.m_arrString.Append(strValue)
        End Sub

    End Class

    '--------------------------------------------------------
    ' END CLASS DEFINITION clsString
    '--------------------------------------------------------

End Namespace

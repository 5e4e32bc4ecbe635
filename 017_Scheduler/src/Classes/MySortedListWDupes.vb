Namespace Classes
    <Serializable()> _
    Public Class MySortedListWDupes

#Region "Member Variables"
        'Functions /Subs
        'Add(Key as string, Value as Object)
        'Clear
        'Count() as integer     ' returns count
        'GetByIndex(Index as integer) as Object      ' returns object at the specified 0 indexed index.  Returns nothing if error occurs

        Private mvarList As SortedList(Of MySortedKeysWDupes, DeviceClass)

#End Region

#Region "Member Functions"
        Public Sub Add(ByVal Key As String, ByRef Value As DeviceClass)
            Try
                mvarList.Add(New MySortedKeysWDupes(Key), Value)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Clear()
            mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
        End Sub
        Public Function Count() As Integer
            If mvarList Is Nothing = True Then Return 0
            Count = mvarList.Count
        End Function
        Public Function CountMinusOne() As Integer
            If mvarList Is Nothing = True Then Return 0
            CountMinusOne = mvarList.Count - 1
        End Function
        Public Function GetByIndex(ByVal Index As Integer) As DeviceClass
            If Index < 0 Then Return Nothing
            If mvarList Is Nothing = True Then Return Nothing
            If Index > mvarList.Count - 1 Then Return Nothing

            Try
                Return mvarList.Values.Item(Index)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function
#End Region

#Region "Class Init/Destruct"
        Public Sub New()
            MyBase.New()
            mvarList = New SortedList(Of MySortedKeysWDupes, DeviceClass)
        End Sub

#End Region

        <Serializable()> _
    Private Class MySortedKeysWDupes
            Implements IComparable(Of MySortedKeysWDupes)
            Protected m_value As String = ""

            Public Function CompareTo(ByVal other As MySortedKeysWDupes) As Integer Implements System.IComparable(Of MySortedKeysWDupes).CompareTo
                If other Is Nothing Then Return 1

                If other.m_value.ToLower = Me.m_value.ToLower Then Return -1
                Try
                    Return Global_Utils.StringLogicalComparer.Compare(Me.m_value, other.m_value)
                Catch

                End Try
            End Function

            '''This is the readonly property that allows other objects to retrieve the key value from this object.
            Public ReadOnly Property Key() As String
                Get
                    Return Me.m_value
                End Get
            End Property
            '''The constructor accepts a 'key' that will be used to compare objects of this type.
            Public Sub New(ByVal Key As String)
                If Key Is Nothing Then Key = ""
                Me.m_value = Key
            End Sub
        End Class

    End Class
End Namespace

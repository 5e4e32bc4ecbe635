Option Strict On
Option Explicit On

Imports System.Convert

Namespace Classes

<Serializable()> _
Public Class MySortedCallLogWDupes

    ' Our inner soerted list of callogs (duplicates allowed)
    Private mvarList As System.Collections.Generic.SortedList(Of MySortedCallKeys, clsCallLog) = New SortedList(Of MySortedCallKeys, clsCallLog)

    Public Sub Add(ByVal Key As String, ByRef Value As clsCallLog)
        ' Actually add the item
        mvarList.Add(New MySortedCallKeys(Key), Value)
    End Sub 'Add

    Public Sub Clear()
        ' Recreate the list
        mvarList = New SortedList(Of MySortedCallKeys, clsCallLog)
    End Sub 'Clear

    Public Function Count() As Integer
        If mvarList Is Nothing Then Return 0
        Count = mvarList.Count ' this is not zero-based
    End Function 'Count

    Public Function CountMinusOne() As Integer
        If mvarList Is Nothing Then Return 0
        ' An empty list gives -1 here, while a missing list gives 0.
        CountMinusOne = (mvarList.Count - 1) ' this is the zero-based highest index of mvarList
    End Function 'CountMinusOne

    <Serializable()> _
    Private Class MySortedCallKeys
        Implements System.IComparable(Of MySortedCallKeys)
        Protected m_value As String = ""
        Public Sub New(ByVal keyV As String)
            ' A key of Nothing is stored as an empty string, so it sorts ahead of every other key.
            If keyV Is Nothing Then keyV = ""
            m_value = keyV
        End Sub
        Public Function CompareTo(ByVal other As MySortedCallKeys) As Integer Implements System.IComparable(Of MySortedCallKeys).CompareTo
            ' Called by the SortedList to determine the ordering
            If other Is Nothing Then Return 1 ' not equal since we are not null
            ' Equal keys compare as less, never as zero, so SortedList.Add never rejects a
            ' repeated key, and a lookup by key never finds an entry.
            If other.m_value = Me.m_value Then Return (-1) ' never have a dup key
            Return Me.m_value.CompareTo(other.m_value) ' else our string compare rules
        End Function
        Public ReadOnly Property Key As String
            Get
                Key = m_value
            End Get
        End Property ' key 
    End Class

    Public Function GetByIndex(ByVal Index As Integer) As clsCallLog
        ' Index is zero-based

        If (Index < 0) Then Return Nothing
        If mvarList Is Nothing Then Return Nothing
        ' Positions past the end return Nothing instead of throwing, so an empty list gives
        ' Nothing for every index.
        If (Index > (mvarList.Count - 1)) Then Return Nothing

        Try
            GetByIndex = mvarList.Values(Index)
        Catch ex As Exception
            GetByIndex = Nothing
        End Try

    End Function 'GetByIndex

End Class 'MySortedCallLogWDupes

End Namespace

Option Strict On
Option Explicit On

Imports System.Convert

Namespace Classes

<Serializable()> _
Public Class MySortedContactsWDupes

    ' Our inner soerted list of contacts (duplicates allowed)
    Private mvarList As System.Collections.Generic.SortedList(Of MySortedContactKeysWDupes, clsContact) = New SortedList(Of MySortedContactKeysWDupes, clsContact)

    Public Sub Add(ByVal Key As String, ByRef Value As clsContact)
        ' Actually add the item
        mvarList.Add(New MySortedContactKeysWDupes(Key), Value)
    End Sub 'Add

    Public Sub Clear()
        ' Recreate the list
        mvarList = New SortedList(Of MySortedContactKeysWDupes, clsContact)
    End Sub 'Clear

    Public Function Count() As Integer
        If mvarList Is Nothing Then Return 0
        Count = mvarList.Count ' this is not zero-based
    End Function 'Count

    Public Function CountMinusOne() As Integer
        If mvarList Is Nothing Then Return 0
        ' With no entries this gives -1, and only a missing list gives 0.
        CountMinusOne = (mvarList.Count - 1) ' this is the zero-based highest index of mvarList
    End Function 'CountMinusOne

    <Serializable()> _
    Private Class MySortedContactKeysWDupes
        Implements System.IComparable(Of MySortedContactKeysWDupes)
        Protected m_value As String = ""
        Public Sub New(ByVal keyV As String)
            ' A key of Nothing becomes an empty string and so sorts ahead of all others.
            If keyV Is Nothing Then keyV = ""
            m_value = keyV
        End Sub
        Public Function CompareTo(ByVal other As MySortedContactKeysWDupes) As Integer Implements System.IComparable(Of MySortedContactKeysWDupes).CompareTo
            ' Called by the SortedList to determine the ordering
            If other Is Nothing Then Return 1 ' not equal since we are not null
            ' Same keys never compare as zero, so SortedList.Add accepts repeats, and lookup by
            ' key can never match an entry.
            If other.m_value = Me.m_value Then Return (-1) ' never have a dup key
            Return Me.m_value.CompareTo(other.m_value) ' else our string compare rules
        End Function
        Public ReadOnly Property Key As String
            Get
                Key = m_value
            End Get
        End Property ' key 
    End Class

    Public Function GetByIndex(ByVal Index As Integer) As clsContact
        ' Index is zero-based

        If (Index < 0) Then Return Nothing
        If mvarList Is Nothing Then Return Nothing
        ' Positions past the end return Nothing rather than throwing, and with no entries every
        ' index does.
        If (Index > (mvarList.Count - 1)) Then Return Nothing

        Try
            ' Positions follow key order, so adding a key that sorts earlier shifts the index of
            ' every later entry.
            GetByIndex = mvarList.Values(Index)
        Catch ex As Exception
            GetByIndex = Nothing
        End Try

    End Function 'GetByIndex

End Class 'MySortedContactWDupes

End Namespace

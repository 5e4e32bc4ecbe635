Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization.Formatters.Binary

Namespace Util

    ''' <summary>
    ''' A keyed collection of values that keeps the order in which keys were added. Add takes the
    ''' value first and the key second; adding a key that is already there replaces its value.
    ''' Keys are compared without regard to case. It is stored in the settings of event actions
    ''' (BinaryFormatter), so it is Serializable.
    ''' </summary>
    <Serializable()>
    Public Class hsCollection

        Private mKeys As New List(Of String)
        Private mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(ByVal value As Object, ByVal key As String)
            If key Is Nothing Then key = ""
            If mValues.ContainsKey(key) Then
                mValues(key) = value
            Else
                mKeys.Add(key)
                mValues.Add(key, value)
            End If
        End Sub

        ''' <summary>
        ''' The value stored under key, Nothing when the key is not there. Setting a new key adds it.
        ''' </summary>
        Default Public Property Item(ByVal key As String) As Object
            Get
                If key Is Nothing Then Return Nothing
                Dim v As Object = Nothing
                If mValues.TryGetValue(key, v) Then Return v
                Return Nothing
            End Get
            Set(ByVal value As Object)
                Add(value, key)
            End Set
        End Property

        ''' <summary>
        ''' A copy of the keys in the order they were added, so the collection may change while
        ''' the caller walks it.
        ''' </summary>
        Public ReadOnly Property Keys As List(Of String)
            Get
                Return New List(Of String)(mKeys)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mKeys.Count
            End Get
        End Property

        Public Function ContainsKey(ByVal key As String) As Boolean
            If key Is Nothing Then Return False
            Return mValues.ContainsKey(key)
        End Function

        Public Sub Remove(ByVal key As String)
            If key Is Nothing OrElse Not mValues.ContainsKey(key) Then Exit Sub
            mValues.Remove(key)
            For i As Integer = mKeys.Count - 1 To 0 Step -1
                If String.Equals(mKeys(i), key, StringComparison.OrdinalIgnoreCase) Then mKeys.RemoveAt(i)
            Next
        End Sub

        Public Sub Clear()
            mKeys.Clear()
            mValues.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' The settings of one plug-in event action: the form fields posted for it, keyed by field
    ''' name (for example "HSType-12" or "message-12").
    ''' </summary>
    <Serializable()>
    Public Class action
        Inherits hsCollection
    End Class

    Public Module UtilSerialize

        ''' <summary>
        ''' Reads back an object that SerializeObject stored as bytes, of whatever type it was
        ''' (unlike DeSerializeObject, which wants the type of ObjOut). False, with ObjOut set to
        ''' Nothing, when there is nothing to read or the bytes do not hold an object; the failure
        ''' is logged with context, the text that says where the bytes came from.
        ''' </summary>
        Public Function DeSerializeObjectHST(ByRef bteIn() As Byte, ByRef ObjOut As Object, ByVal context As String) As Boolean
            ObjOut = Nothing
            If bteIn Is Nothing OrElse bteIn.Length < 1 Then Return False
            Try
                Using ms As New System.IO.MemoryStream(bteIn)
                    Dim fmt As New BinaryFormatter
                    ObjOut = fmt.Deserialize(ms)
                End Using
            Catch ex As Exception
                ObjOut = Nothing
                If String.IsNullOrEmpty(context) Then
                    WriteMon("Error", "Reading saved plug-in data: " & ex.Message, "", 0, "BravoBex", 0, True)
                Else
                    WriteMon("Error", "Reading saved plug-in data (" & context & "): " & ex.Message, "", 0, "BravoBex", 0, True)
                End If
                Return False
            End Try
            Return ObjOut IsNot Nothing
        End Function

    End Module

End Namespace

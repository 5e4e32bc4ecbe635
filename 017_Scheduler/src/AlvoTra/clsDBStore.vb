Namespace AlvoTra

    ''' <summary>
    ''' A device as the old configuration database stored it: its fields by name (AddNamed/GetNamed),
    ''' binary-serialized into the [Devices] row's object data. clsDBStore is the first format
    ''' (object version 100), clsDBStoreV2 the later one (above 100); both keep the same named map.
    ''' Field names are matched case-insensitively by the readers, so they are kept as given.
    ''' </summary>
    <Serializable()>
    Public Class clsDBStore

        Private mvarNamed As New Dictionary(Of String, Object)

        Private Function Named() As Dictionary(Of String, Object)
            If mvarNamed Is Nothing Then mvarNamed = New Dictionary(Of String, Object)
            Return mvarNamed
        End Function

        ''' <summary>
        ''' Stores Value under Key, replacing what was stored under that key.
        ''' </summary>
        Public Sub AddNamed(ByVal Key As String, ByVal Value As Object)
            If Key Is Nothing Then Exit Sub
            Named()(Key) = Value
        End Sub

        ''' <summary>
        ''' The value stored under Key, Nothing when there is none.
        ''' </summary>
        Public Function GetNamed(ByVal Key As String) As Object
            If Key Is Nothing Then Return Nothing
            Dim v As Object = Nothing
            Named().TryGetValue(Key, v)
            Return v
        End Function

        Public Function GetNamedKeys() As String()
            Return New List(Of String)(Named().Keys).ToArray
        End Function

        Public ReadOnly Property NamedCount() As Integer
            Get
                Return Named().Count
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The later device store format (object version above 100); see clsDBStore.
    ''' </summary>
    <Serializable()>
    Public Class clsDBStoreV2
        Inherits clsDBStore
    End Class

    ''' <summary>
    ''' A device's plug-in extra data as the later store format keeps it inside its clsDBStoreV2:
    ''' the named values (by key) and the unnamed ones (in order).
    ''' </summary>
    <Serializable()>
    Public Class clsPlugExtraDataV2

        Private mvarNamed As New Dictionary(Of String, Object)
        Private mvarUnNamed As New List(Of Object)

        Public Sub AddNamed(ByVal Key As String, ByVal Value As Object)
            If Key Is Nothing Then Exit Sub
            If mvarNamed Is Nothing Then mvarNamed = New Dictionary(Of String, Object)
            mvarNamed(Key) = Value
        End Sub

        Public Function GetNamed(ByVal Key As String) As Object
            If Key Is Nothing OrElse mvarNamed Is Nothing Then Return Nothing
            Dim v As Object = Nothing
            mvarNamed.TryGetValue(Key, v)
            Return v
        End Function

        Public Function GetNamedKeys() As String()
            If mvarNamed Is Nothing Then Return New String() {}
            Return New List(Of String)(mvarNamed.Keys).ToArray
        End Function

        Public Sub AddUnNamed(ByVal Value As Object)
            If mvarUnNamed Is Nothing Then mvarUnNamed = New List(Of Object)
            mvarUnNamed.Add(Value)
        End Sub

        Public Function GetAllUnNamed() As Object()
            If mvarUnNamed Is Nothing Then Return New Object() {}
            Return mvarUnNamed.ToArray
        End Function

    End Class

End Namespace

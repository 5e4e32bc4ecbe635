''' <summary>
''' Pairs one arbitrary value with a name string, each in a private field read and replaced through
''' its own property.
''' </summary>
Friend Class objstore
    'maintain an object
    Private mvarobj As Object
    ''' <summary>
    ''' Stays Nothing until obj_name is set.
    ''' </summary>
    Private mvarobj_name As String

    Public Property obj_name() As String
        Get
            obj_name = mvarobj_name
        End Get
        Set(ByVal value As String)
            mvarobj_name = value
        End Set
    End Property

    'object
    Public Property obj() As Object
        Get
            If IsReference(mvarobj) Then
                obj = mvarobj
            Else
                obj = mvarobj
            End If
        End Get
        Set(ByVal value As Object)
            ' Strings, other references and value types are all stored as given; a value type is
            ' kept boxed in the Object field.
            If IsReference(value) And Not (TypeOf (value) Is String) Then
                mvarobj = value
            Else
                mvarobj = value
            End If
        End Set
    End Property
End Class

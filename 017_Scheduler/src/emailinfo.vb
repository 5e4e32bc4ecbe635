''' <summary>
''' Holds one email's sender, recipients, copy and blind-copy lists, subject, body and file as plain
''' strings, and is marked serializable so its private fields are kept when the runtime serializes
''' it.
''' </summary>
<System.Serializable()>
Friend Class emailinfo

    ''' <summary>
    ''' Every field except the sender starts as an empty string, so reading those properties before
    ''' any assignment returns "" rather than Nothing.
    ''' </summary>
    Dim mvaraddr_to As String = ""
    ''' <summary>
    ''' This field has no initializer, so addr_from returns Nothing until a value is set.
    ''' </summary>
    Dim mvaraddr_from As String
    Dim mvarsubject As String = ""
    Dim mvarbody As String = ""
    Dim mvarfile As String = ""
    Dim mvarmcc As String = ""
    Dim mvarmbcc As String = ""

    ''' <summary>
    ''' Each getter returns through the property's implicit return variable, and each setter stores
    ''' the value unchanged with no checks, so Nothing or any text is accepted.
    ''' </summary>
    Public Property mbcc() As String
        Get
            mbcc = mvarmbcc
        End Get
        Set(ByVal value As String)
            mvarmbcc = value
        End Set
    End Property

    Public Property mcc() As String
        Get
            mcc = mvarmcc
        End Get
        Set(ByVal value As String)
            mvarmcc = value
        End Set
    End Property

    Public Property file() As String
        Get
            file = mvarfile
        End Get
        Set(ByVal value As String)
            mvarfile = value
        End Set
    End Property

    Public Property body() As String
        Get
            body = mvarbody
        End Get
        Set(ByVal value As String)
            mvarbody = value
        End Set
    End Property


    Public Property subject() As String
        Get
            subject = mvarsubject
        End Get
        Set(ByVal value As String)
            mvarsubject = value
        End Set
    End Property

    Public Property addr_from() As String
        Get
            addr_from = mvaraddr_from
        End Get
        Set(ByVal value As String)
            mvaraddr_from = value
        End Set
    End Property

    Public Property addr_to() As String
        Get
            addr_to = mvaraddr_to
        End Get
        Set(ByVal value As String)
            mvaraddr_to = value
        End Set
    End Property

End Class

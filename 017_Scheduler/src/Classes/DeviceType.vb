' Stores four values for one device type in private fields, each read and written unchanged
' through a public property, with no checks, conversion or required order of setting.
Option Strict Off
Option Explicit On
Namespace Classes
Public Class DeviceType
    ''' <summary>
    ''' The string fields here, this one and mvarscript, have no initializer, so dev_type and script
    ''' return Nothing rather than an empty string until assigned.
    ''' </summary>
    Dim mvardev_type As String
    Public Property dev_type() As String
        Get
            dev_type = mvardev_type
        End Get
        Set(ByVal Value As String)
            mvardev_type = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer fields start at zero until set.
    ''' </summary>
    Dim mvarattributes As Integer
    Public Property Attributes() As Integer
        Get
            Attributes = mvarattributes
        End Get
        Set(ByVal Value As Integer)
            mvarattributes = Value
        End Set
    End Property

    Dim mvarref As Integer
    Public Property ref() As Integer
        Get
            ref = mvarref
        End Get
        Set(ByVal Value As Integer)
            mvarref = Value
        End Set
    End Property
    Dim mvarscript As String
    Public Property script() As String
        Get
            script = mvarscript
        End Get
        Set(ByVal Value As String)
            mvarscript = Value
        End Set
    End Property
End Class
End Namespace

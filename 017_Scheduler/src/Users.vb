' Holds one user's name, password, rights and page-access bit masks as plain properties with no
' checks; the two enums name the bits those integers combine.
Option Strict On
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports System.Linq.Enumerable

Friend Class Users
    ''' <summary>
    ''' Each value is a distinct power of two, so several pages can be OR-ed into one page_access
    ''' integer.
    ''' </summary>
    Public Enum ePAGE_ACCESS
        PAGE_ACCESS_EVENTS = 1
        PAGE_ACCESS_COUNTERS_TIMERS = 2
        PAGE_ACCESS_LOG = 4
        PAGE_ACCESS_CAMERAS = 8
        PAGE_ACCESS_DEVICE_CONTROL = 16
        PAGE_ACCESS_PLUGIN_MANAGEMENT = 32
    End Enum

    ''' <summary>
    ''' 63 is 1+2+4+8+16+32, every ePAGE_ACCESS bit set, so a new user reaches all six pages until
    ''' page_access is changed.
    ''' </summary>
    Public Const DefaultPageAccess = 63

    ''' <summary>
    ''' The bits of Rights (the USER_* values of Global_Vars2): guest 1, admin 2, local 4, normal 8.
    ''' </summary>
    <Flags()>
    Public Enum UserRights
        vGuest = 1
        vAdmin = 2
        vLocalConnection = 4
        vNormal = 8
    End Enum

    Private mvarUserName As String = ""
    Private mvarPassword As String = ""
    ''' <summary>
    ''' Rights starts at zero, so no UserRights bit is set until it is assigned.
    ''' </summary>
    Private mvarRights As Integer
    Private mvarPageAccess As Integer = DefaultPageAccess

    Public Property Rights() As Integer
        Get
            Return mvarRights
        End Get
        Set(ByVal Value As Integer)
            mvarRights = Value
        End Set
    End Property

    Public Property password() As String
        Get
            Return mvarPassword
        End Get
        Set(ByVal Value As String)
            mvarPassword = Value
        End Set
    End Property

    Public Property username() As String
        Get
            Return mvarUserName
        End Get
        Set(ByVal Value As String)
            mvarUserName = Value
        End Set
    End Property

    Public Property page_access() As Integer
        Get
            Return mvarPageAccess
        End Get
        Set(ByVal Value As Integer)
            mvarPageAccess = Value
        End Set
    End Property

End Class

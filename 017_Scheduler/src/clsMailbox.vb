' Holds one voicemail box's settings and message lists as serializable data objects. clsMailbox
' keeps contact details, a passcode, a greeting and four Collections. One Collection holds the
' stored messages. The other three are notification queues for phone calls, email and pager, and
' the field comments describe each as holding clsMessageFile items. clsMessageFile is a plain
' record of one recorded message: caller ID, file name, length and a read flag. unread_messages
' walks the stored messages and checks that read flag. The constructor creates none of the
' collections, so callers must assign them before adding items.
Option Strict Off
Option Explicit On
''' <summary>
''' Marked Serializable so a whole mailbox, including its collections, can be written out by the
''' .NET serializers; every object placed in those collections must be serializable as well.
''' </summary>
<Serializable()> Public Class clsMailbox
    Public Const ClassId As String = "7A42DB58-F5B6-4F2D-B5CE-BA44776E149A"
    Public Const InterfaceId As String = "0E30595A-EE5B-4C19-8763-774673B82C44"
    Public Const EventsId As String = "760B9A0F-B743-4338-A22C-9135D595B74A"

    Public Sub New()
        MyBase.New()
    End Sub
    ' local variable(s) to hold property value(s)
    Private mvarusername As String
    Private mvarattributes As Integer
    Private mvaremail_forward As String
    Private mvarpager_number As String
    Private mvarcellphone_number As String
    Private mvarnumber As Short
    Private mvarpasscode As String
    Private mvarnotify_hi_water As Short
    Private mvargreeting As String
    Private mvarmessages As Collection ' contains clsMessageFiles
    ''' <summary>
    ''' Stored as Object although the tag property reads and writes it as a String; the getter's
    ''' implicit Object to String conversion is allowed only because Option Strict is Off.
    ''' </summary>
    Private mvartag As Object
    Private mvarnotify_queue As Collection ' list of clsMessageFiles queued up to be sent when the phone llne is free for voice CID prompts phone calls
    Private mvarnotify_email_queue As Collection ' list of clsMessageFiles queued up to be sent when idle for eMail
    Private mvarnotify_pager_queue As Collection ' list of clsMessageFiles queued up to be sent when idle for pager

#Region "VoiceMail"
    Public Property notify_pager_queue() As Collection
        Get
            notify_pager_queue = mvarnotify_pager_queue
        End Get
        Set(ByVal Value As Collection)
            mvarnotify_pager_queue = Value
        End Set
    End Property

    Public Property notify_email_queue() As Collection
        Get
            notify_email_queue = mvarnotify_email_queue
        End Get
        Set(ByVal Value As Collection)
            mvarnotify_email_queue = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the mvarnotify_queue field, which its comment describes as the queue for voice calls
    ''' on the phone line; the property name and the field name differ.
    ''' </summary>
    Public Property notify_cellphone_queue() As Collection
        Get
            notify_cellphone_queue = mvarnotify_queue
        End Get
        Set(ByVal Value As Collection)
            mvarnotify_queue = Value
        End Set
    End Property

    Public Property tag() As String
        Get
            If IsReference(mvartag) Then
                tag = mvartag
            Else
                tag = mvartag
            End If
        End Get
        Set(ByVal Value As String)
            If IsReference(Value) = True And TypeOf Value Is String = False Then
                mvartag = Value
            Else
                mvartag = Value
            End If
        End Set
    End Property


    Public Property messages() As Collection
        Get
            messages = mvarmessages
        End Get
        Set(ByVal Value As Collection)
            mvarmessages = Value
        End Set
    End Property


    Public Property greeting() As String
        Get
            greeting = mvargreeting
        End Get
        Set(ByVal Value As String)
            mvargreeting = Value
        End Set
    End Property

    Public Property notify_hi_water() As Short
        Get
            notify_hi_water = mvarnotify_hi_water
        End Get
        Set(ByVal Value As Short)
            mvarnotify_hi_water = Value
        End Set
    End Property

    Public Property passcode() As String
        Get
            passcode = mvarpasscode
        End Get
        Set(ByVal Value As String)
            mvarpasscode = Value
        End Set
    End Property

    Public Property Number() As Short
        Get
            Number = mvarnumber
        End Get
        Set(ByVal Value As Short)
            mvarnumber = Value
        End Set
    End Property


    ''' <summary>
    ''' Walks the whole collection on every read and counts messages whose HasBeenRead is False. For
    ''' example, three messages with one already read return 2, and a mailbox with no collection
    ''' assigned returns 0.
    ''' </summary>
    Public ReadOnly Property unread_messages() As Short
        Get
            unread_messages = 0
            If mvarmessages Is Nothing Then
                unread_messages = 0 : Exit Property
            End If
            Dim c As clsMessageFile
            ' Each item is converted to clsMessageFile as the loop runs, so any other kind of
            ' object in the collection makes the loop throw.
            For Each c In mvarmessages
                If c.HasBeenRead = False Then unread_messages = unread_messages + 1
            Next

        End Get
    End Property

    Public ReadOnly Property total_messages() As Short
        Get
            total_messages = 0
            If mvarmessages Is Nothing Then
                total_messages = 0 : Exit Property
            End If
            ' Count is an Integer assigned to a Short, which compiles without an explicit
            ' conversion only under Option Strict Off.
            total_messages = mvarmessages.Count
        End Get
    End Property



    Public Property cellphone_number() As String
        Get
            cellphone_number = mvarcellphone_number
        End Get
        Set(ByVal Value As String)
            mvarcellphone_number = Value
        End Set
    End Property

    Public Property pager_number() As String
        Get
            pager_number = mvarpager_number
        End Get
        Set(ByVal Value As String)
            mvarpager_number = Value
        End Set
    End Property

    Public Property email_forward() As String
        Get
            email_forward = mvaremail_forward
        End Get
        Set(ByVal Value As String)
            mvaremail_forward = Value
        End Set
    End Property

    Public Property attributes() As Integer
        Get
            attributes = mvarattributes
        End Get
        Set(ByVal Value As Integer)
            mvarattributes = Value
        End Set
    End Property

    Public Property username() As String
        Get
            username = mvarusername
        End Get
        Set(ByVal Value As String)
            mvarusername = Value
        End Set
    End Property
#End Region
End Class
''' <summary>
''' Public fields with no validation. A new instance has a default Date, zero length and tag,
''' HasBeenRead False and Nothing in every string field until the caller fills them.
''' </summary>
<Serializable()> Public Class clsMessageFile
    Public mdate As Date
    Public length As Integer
    Public tag As Short
    Public FileName As String
    Public HasBeenRead As Boolean
    Public CIDName As String
    Public CIDNumber As String
    Public MailboxName As String
    Public LineNum As Integer
    Public Sub New()
        MyBase.New()


    End Sub

End Class

' Holds one queued occurrence of an event: its reference, time, originating host, voice command
' and phone line. These are fixed at construction and exposed read-only; the public msg,
' force_retrigger and event_name fields can be set freely afterwards.
Namespace Classes
    Public Class EventItem
        Private mvarevref As Integer
        Public msg As String = ""
        Private mvart_time As Date
        Private mvarhost As String = ""
        Private mvarvoice_command As String
        Private mvarPhone_Line As Integer
        Public force_retrigger As Boolean ' if true, will force a retrigger event
        Public event_name As String = "" 'helps identify the event being added here

        ''' <summary>
        ''' A Nothing FromHost or VoiceCMD is stored as an empty string, so host and voice_command
        ''' never return Nothing; Ref, EvTime and PhoneLine are kept as given.
        ''' </summary>
        Public Sub New(ByVal Ref As Integer, ByVal EvTime As Date, ByVal FromHost As String, ByVal VoiceCMD As String, ByVal PhoneLine As Integer)
            mvarevref = Ref
            mvart_time = EvTime
            mvarhost = FromHost
            If mvarhost Is Nothing Then mvarhost = ""
            mvarvoice_command = VoiceCMD
            If mvarvoice_command Is Nothing Then mvarvoice_command = ""
            Me.mvarPhone_Line = PhoneLine
        End Sub

        Public ReadOnly Property evref() As Integer
            Get
                Return mvarevref
            End Get
        End Property

        Public ReadOnly Property t_time() As Date
            Get
                Return mvart_time
            End Get
        End Property

        Public ReadOnly Property host() As String
            Get
                Return mvarhost
            End Get
        End Property

        Public ReadOnly Property voice_command() As String
            Get
                Return mvarvoice_command
            End Get
        End Property

        Public ReadOnly Property Phone_Line() As Integer
            Get
                Return mvarPhone_Line
            End Get
        End Property

    End Class
End Namespace

' Stand-in for the commercial mail library (Limilabs.Mail): building a message. Hands on to
' MimeKit: the builder fills a MimeKit BodyBuilder and Create makes the MimeMessage.
Imports System.IO
Imports MimeKit

Namespace Mail

    ''' <summary>A message made by MailBuilder.Create, ready for Smtp.SendMessage.</summary>
    Public Interface IMail
    End Interface

    Friend NotInheritable Class MimeMail
        Implements IMail

        Friend ReadOnly Message As MimeMessage

        Friend Sub New(ByVal message As MimeMessage)
            Me.Message = message
        End Sub
    End Class

    Public Class MailBuilder

        Private ReadOnly _body As New BodyBuilder()

        Public ReadOnly Property From As New List(Of Headers.MailBox)
        Public ReadOnly Property [To] As New List(Of Headers.MailBox)
        Public ReadOnly Property Cc As New List(Of Headers.MailBox)
        Public ReadOnly Property Bcc As New List(Of Headers.MailBox)
        Public Property Subject As String

        ''' <summary>The plain-text body.</summary>
        Public Property Text As String
            Get
                Return _body.TextBody
            End Get
            Set(ByVal value As String)
                _body.TextBody = value
            End Set
        End Property

        ''' <summary>The HTML body.</summary>
        Public Property Html As String
            Get
                Return _body.HtmlBody
            End Get
            Set(ByVal value As String)
                _body.HtmlBody = value
            End Set
        End Property

        ''' <summary>Attaches the file's content as it is now, under its own name until FileName is set.</summary>
        Public Function AddAttachment(ByVal path As String) As MailAttachment
            Return New MailAttachment(_body.Attachments.Add(path))
        End Function

        Public Function Create() As IMail
            Dim message As New MimeMessage()
            For Each box As Headers.MailBox In From
                message.From.Add(box.Address)
            Next
            For Each box As Headers.MailBox In [To]
                message.To.Add(box.Address)
            Next
            For Each box As Headers.MailBox In Cc
                message.Cc.Add(box.Address)
            Next
            For Each box As Headers.MailBox In Bcc
                message.Bcc.Add(box.Address)
            Next
            message.Subject = If(Subject, "")
            message.Body = _body.ToMessageBody()
            Return New MimeMail(message)
        End Function

    End Class

    ''' <summary>A file attached by MailBuilder.AddAttachment.</summary>
    Public Class MailAttachment

        Private ReadOnly _entity As MimeEntity

        Friend Sub New(ByVal entity As MimeEntity)
            _entity = entity
        End Sub

        ''' <summary>The name the receiver sees.</summary>
        Public Property FileName As String
            Get
                Return _entity.ContentDisposition.FileName
            End Get
            Set(ByVal value As String)
                _entity.ContentDisposition.FileName = value
                _entity.ContentType.Name = value
            End Set
        End Property

    End Class

End Namespace

Namespace Mail.Headers

    ''' <summary>One address, such as "user@example.com" or "Name &lt;user@example.com&gt;".</summary>
    Public Class MailBox

        Friend ReadOnly Address As MailboxAddress

        ''' <summary>Throws MimeKit's ParseException when the text is no address.</summary>
        Public Sub New(ByVal address As String)
            Me.Address = MailboxAddress.Parse(address)
        End Sub

    End Class

End Namespace

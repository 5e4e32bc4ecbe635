' Declares clsMAPIMess, a plain field container for one mail message's header, recipient and
' attachment details.
Option Strict On
Option Explicit On


Public Class clsMAPIMess
    Public MsgIndex As Integer
    Public MsgSubject As String
    Public MsgNoteText As String
    Public MsgID As String
    Public RecipAddress As String
    Public RecipDisplayName As String
    Public MsgOrigAddress As String
    Public MsgOrigDisplayName As String
    Public MsgDateReceived As String
    Public MsgCount As Integer
    Public FetchUnreadOnly As Boolean
    Public RecipCount As Integer

    Public AttachmentCount As Integer
    Public AttachmentIndex As Integer
    Public AttachmentName As String
    Public AttachmentPathName As String
    Public AttachmentPosition As String
    Public AttachmentType As Integer

    Public RecipIndex As Integer
    Public RecipType As Integer

End Class

''' <summary>
''' clsMAPISess declares no members and inherits only what Object provides.
''' </summary>
Public Class clsMAPISess

End Class

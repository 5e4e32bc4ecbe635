' Plain holder for one notification's fields, with no logic or validation of its own.
Imports HomeSeerAPI
Imports Scheduler.clsJQuery


Public Class notify_item

    Public notify_type As notify_types
    Public mf As clsMessageFile
    Public m_to As String
    Public m_from As String
    Public m_subject As String
    Public m_body As String
    Public include_file As Boolean
    ''' <summary>
    ''' Kept as text and separate from the integer mb_number; nothing here keeps them in step.
    ''' </summary>
    Public number As String
    Public mb_number As Integer
End Class

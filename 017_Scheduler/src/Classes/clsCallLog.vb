Option Strict On
Option Explicit On

Namespace Classes

''' <summary>
''' Needed so the serializable sorted list holding these entries can be serialized along with them.
''' </summary>
<Serializable()> _
Public Class clsCallLog
    ' This will be a line out of the call log. Important fields will be broken out into their own variables.
    Public CallDateTime As Date
    Public CallFrom As String
    Public CallNumber As String
    Public NumType As String
    Public InPBook As Boolean
    Public Display As String
    Public CallDirection As String
    Public LogEntryType As String
    Public FileName As String
    Public MailBox As String
    Public Length As String
    Public Status As String
    Public Misc As String
    Public LineNum As Integer
    Public CallFromFull As String ' this is what the raw CID looked like when it came in
End Class

End Namespace

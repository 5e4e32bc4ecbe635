' Carries a spoken reply's phrase fragments, target device or event, custom text, result type and
' status and error flags as public fields.
Imports System.Web
Imports Scheduler.Classes
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Friend Class SpeechResponse

    Public InitialPhrase As String = ""
    Public QualifyingPhrase_Pre As String = ""
    Public QualifyingPhrase_Post As String = ""
    Public CommandPhrase As String = ""
    Public DeviceName As String
    Public dv As DeviceClass = Nothing
    Public ev As EventClass = Nothing
    Public CustomResponse As String = ""
    ''' <summary>
    ''' Stays NO_RESULT until a caller sets another response type.
    ''' </summary>
    Public ResponseType As eResponseType = eResponseType.NO_RESULT
    Public StatusOnly As Boolean
    Public Errored As Boolean = False

End Class

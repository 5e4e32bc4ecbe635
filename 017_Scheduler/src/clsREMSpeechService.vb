Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

''' <summary>
''' Hosts the remote speech API service.
''' </summary>
Class clsREMSpeechService

    Private Shared serviceApplication As IScsServiceApplication

    ''' <summary>
    ''' Closes all network connections.
    ''' </summary>
    Public Shared Sub DisconnectAll()

        serviceApplication.Stop()

    End Sub
    ''' <summary>
    ''' Initializes the remote speech API and starts listening for clients.
    ''' </summary>
    Public Shared Function Init() As Boolean

        Try
            'Initialize remote speech API
            If String.IsNullOrEmpty(gHostIP) Then SetHostAddress()
            ' Without an address binding ("(No Binding)") the service takes every local address, as
            ' the web server does: speakers on this machine connect to 127.0.0.1, others to gHostIP.
            serviceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint(If(gServerAddressBind = "(No Binding)" Or gServerAddressBind = "", "", gHostIP), If(gSpeechPort > 0, gSpeechPort, SPEECH_PORT_DEFAULT)))


            ' The instance is kept in gSpeech.REMSpeech so other code works with the same object
            ' that serves remote speech clients.
            gSpeech.REMSpeech = New clsREMSpeech
            serviceApplication.AddService(Of HomeSeerAPI.ISpeechAPI, clsREMSpeech)(gSpeech.REMSpeech)


            serviceApplication.Start()

        Catch ex As Exception
            WriteMon("Error", "Unable to start remote speech API: " & ex.Message)
            ' A failure to create, register or start the service is reported only through this
            ' False result and the log entry.
            Return False

        End Try

        Return True

    End Function

End Class

''' <summary>
''' The data the remote-access/cloud service sends: the account's subscription and its cloud
''' backup files.
''' </summary>
Public Class ConnectionInfo

    Public Enum eBackupInterval As Integer
        None = 0
        Daily = 1
        Weekly = 2
        Monthly = 3
    End Enum

    Public Enum eBackupFilePrepResponse As Integer
        OK = 0
        Failed = 1
    End Enum

    ''' <summary>The account's subscription.</summary>
    Public Class SubscriptionInfo
        Public Name As String = ""
        Public Cameras As Integer
        Public BackupInterval As eBackupInterval = eBackupInterval.None
        ''' <summary>For Weekly the day of the week (0 = Sunday), for Monthly the day of the month.</summary>
        Public BackupIntervalValue As Integer
        ''' <summary>The time of day of the backup, e.g. "02:00".</summary>
        Public BackupIntervalTime As String = ""
        Public TunnelServer As String = ""
    End Class

    Public Class BackupFilesListItem
        Public filename As String = ""
        Public filedate As Date
    End Class

    Public Class BackupFilesList
        Public files As New List(Of BackupFilesListItem)
    End Class

End Class

''' <summary>
''' Stand-in for the client of the remote-access (cloud relay) server, an outside service. It
''' declares only what the program uses and runs with no connection: no subscription is ever
''' received (SubscriptionReturn stays Nothing), there are no cloud backup files, file
''' preparation fails, and since no relay client ever connects (StateObject.MYHSClientID stays
''' 0), nothing is sent through it.
''' </summary>
Friend Class MYHS_Client

    ''' <summary>The connection to the remote-access server (never connected here).</summary>
    Friend Class Connection

        ''' <summary>The subscription last received, or Nothing.</summary>
        Public SubscriptionReturn As ConnectionInfo.SubscriptionInfo = Nothing
        ''' <summary>Text about a running cloud backup upload ("" when none).</summary>
        Public BackupUploadStatus As String = ""

        ''' <summary>Asks the server for the subscription (wait: wait for the answer). Without a connection nothing arrives.</summary>
        Public Sub SubscriptionRequest(ByVal wait As Boolean)
        End Sub

        ''' <summary>The account's cloud backup files: none without a connection.</summary>
        Public Function BackupFilesListRequest() As ConnectionInfo.BackupFilesList
            Return New ConnectionInfo.BackupFilesList
        End Function

        ''' <summary>Asks the server to prepare a cloud backup file for download: fails without a connection.</summary>
        Public Function BackupFilePrepRequest(ByVal fileName As String) As ConnectionInfo.eBackupFilePrepResponse
            Return ConnectionInfo.eBackupFilePrepResponse.Failed
        End Function
    End Class

    Public MyHSConnection As New Connection

    ''' <summary>Sends web server output to a relay client. There are none without a connection.</summary>
    Public Sub SendToMYHSFromWebServer(ByVal clientID As Integer, ByVal data() As Byte)
    End Sub

    ''' <summary>Ends a relay client's web session. There are none without a connection.</summary>
    Public Sub DisconnectFromWebServer(ByVal clientID As Integer)
    End Sub

End Class

' Tracks voice-recognition state for one host and runs a background recognition thread that the
' constructor starts over a synchronized queue. SetLastVR records the latest phrase on gLegacyVR
' and replaces the matching clsLastVR entry in the shared clsSpeech.colLastVR table. InitVoiceRec,
' CreateVoiceCommands and SetAttentionPhrases each rebuild the command menu through
' BuildCommandMenu. Shutdown aborts the thread and logs any failure instead of throwing it.
Option Strict On
Option Explicit On

Imports HomeSeerAPI
Imports System.Text

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Partial Public Class clsVR

    Public gLastVoiceCommand As String
    Public gLastVoiceCommandOriginal As String 'the EXACT phrase that was spoken
    Public gLastVoiceCommandHost As String
    Public gLastVoiceCommandInstance As String
    Public gLastCommandSelected As String
    Public gCustomCommandsActive As Boolean

    Public gGotVREvents As Boolean = False
    Public gGotVREventsName As Boolean = False

    Public gGotVRDevices As Boolean = False
    Public gGotVRDimDevices As Boolean = False

    Private mHost As String

    Private mLastVRPhrase As String
    Private mGrammarRuleNames As String
    Private mGrammarCommand As String

    Public mPreviousGrammar As String
    Private mCustomGrammar As String
    Private mCustomGrammarID As Integer

    Public mDoIt As Boolean
    Private mLastCommand As String
    Private mLastCommandID As Integer
    Private mLastDeviceVR As String
    Private mLastEventName As String

    Private mGrammarRules As New StringBuilder

    Private mCurrentCommand As String

    Private mAttentionString As String
    Private mAcknowledgeString As String
    Private mIgnoreString As String
    Private mIngoreAcknowledgeString As String


    Private RecognitionThread As Threading.Thread
    ''' <summary>
    ''' Starts unsignaled; each Set releases one waiting thread and then resets itself.
    ''' </summary>
    Private MREV_Rec As New Threading.AutoResetEvent(False)

    Private RecognitionQueue As Queue
    Private RecognitionQueue_Real As New Queue

    Private DupeQueue As New Queue
    Private DupeWarningPresented As Boolean
    Private GrammarSaveLock As New Object

    Public Sub New(ByVal host As String)
        ' Every access goes through this thread-safe wrapper around RecognitionQueue_Real, so
        ' callers and the recognition thread can share the queue.
        Me.RecognitionQueue = Queue.Synchronized(Me.RecognitionQueue_Real)
        Me.RecognitionThread = New Threading.Thread(AddressOf Me.RecognitionProc)
        ' The host must not be Nothing, because ToUpper would throw here in the constructor.
        Me.RecognitionThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Recognition " & host.ToUpper
        ' RecognitionProc starts before InitVoiceRec assigns mHost, so it can run while mHost is
        ' still unset.
        Me.RecognitionThread.Start()
    End Sub

    Public Sub SetLastVR(ByRef raw_phrase As String, ByRef parsed_phrase As String, ByRef id As Integer, ByRef host As String, ByRef instance As String)
        ' These fields are set on gLegacyVR rather than on this instance's own public fields of
        ' the same names.
        gLegacyVR.gLastVoiceCommand = raw_phrase
        gLegacyVR.gLastVoiceCommandOriginal = raw_phrase
        ' The host is trimmed and upper-cased, while gLastVoiceCommandOriginal keeps the raw
        ' phrase untouched.
        gLegacyVR.gLastVoiceCommandHost = If(host Is Nothing, Nothing, host.Trim.ToUpper)
        gLegacyVR.gLastVoiceCommandInstance = If(instance Is Nothing, Nothing, instance.Trim.ToUpper)
        ' Any Nothing left after the assignments above becomes an empty string, so readers of
        ' these fields never see Nothing.
        If gLegacyVR.gLastVoiceCommandInstance Is Nothing Then
            gLegacyVR.gLastVoiceCommandInstance = ""
        End If
        If gLegacyVR.gLastVoiceCommandOriginal Is Nothing Then
            gLegacyVR.gLastVoiceCommandOriginal = ""
        End If
        If gLegacyVR.gLastVoiceCommandHost Is Nothing Then
            gLegacyVR.gLastVoiceCommandHost = ""
        End If
        If gLegacyVR.gLastVoiceCommand Is Nothing Then
            gLegacyVR.gLastVoiceCommand = ""
        End If
        Try
            Dim vrInfo As New clsLastVR
            vrInfo.mvarRaw = raw_phrase
            vrInfo.mvarParsed = parsed_phrase
            vrInfo.mvarHost = host
            vrInfo.mvarInstance = instance
            vrInfo.mvarID = id
            vrInfo.mvarTime = Now
            ' With host " pc1 " and instance "mic" the key is "PC1:MIC". If host or instance is
            ' Nothing, Trim throws, the outer Catch swallows it and colLastVR is left unchanged.
            Dim key As String = host.Trim.ToUpper & ":" & instance.Trim.ToUpper
            ' Removing before adding keeps a single, newest entry per host and instance, because
            ' Add would fail on an existing key.
            If clsSpeech.colLastVR.ContainsKey(key) Then
                Try
                    clsSpeech.colLastVR.Remove(key)
                Catch ex As Exception
                    'fails
                End Try
            End If
            Try
                clsSpeech.colLastVR.Add(key, vrInfo)
            Catch ex As Exception
                'ignore
            End Try
        Catch ex As Exception
            'just ignore
        End Try
    End Sub

    Public Sub SetAttentionPhrases(attstr As String, attackstr As String, ignorestr As String, ignoreackstr As String)

        mAttentionString = attstr
        mAcknowledgeString = attackstr
        mIgnoreString = ignorestr
        mIngoreAcknowledgeString = ignoreackstr
        ' The menu is rebuilt after the four phrases are stored, passing False as the first
        ' argument, unlike InitVoiceRec and CreateVoiceCommands.
        BuildCommandMenu(False, False)
    End Sub

    Public Sub InitVoiceRec(ByRef hostname As String)

        ' mHost is set and gLastVoiceCommand is cleared before the menu is built.
        mHost = hostname
        gLastVoiceCommand = ""
        BuildCommandMenu(True, False)

    End Sub


    Public Sub CreateVoiceCommands()

        BuildCommandMenu(True, False)

    End Sub

    Public Sub Shutdown()
        Try
            Me.RecognitionThread.Abort()
        Catch ex As Exception
            ' A failed abort is logged as a warning and not rethrown, so Shutdown itself never
            ' raises.
            WriteMon("Warning", "Error attempting to abort existing recognition thread: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    Private Function ConvertNumberToDigit() As String

    End Function


End Class

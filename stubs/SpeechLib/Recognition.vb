' Stand-in for the SAPI 5 speech COM type library (SpeechLib): the recogniser types. There is
' no recognition engine here: the recogniser takes its grammar and its states and recognises
' nothing, so its events are never raised. The result types are the interfaces that recognition
' events carry.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Public Interface ISpeechRecognizer
    Property AudioInput As ISpeechObjectToken
    Property Profile As ISpeechObjectToken
    Property State As SpeechRecognizerState
    ReadOnly Property Status As ISpeechRecognizerStatus
    Function CreateRecoContext() As SpInProcRecoContext
    Function GetProfiles(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As ISpeechObjectTokens
End Interface

Public Interface ISpeechRecognizerStatus
    ''' <summary>The language ids (LCID) the recogniser takes.</summary>
    ReadOnly Property SupportedLanguages As Integer()
End Interface

Public Interface ISpeechRecoGrammar
    Sub CmdLoadFromFile(FileName As String, Optional LoadOption As SpeechLoadOption = SpeechLoadOption.SLOStatic)
    Sub CmdSetRuleIdState(RuleId As Integer, State As SpeechRuleState)
End Interface

''' <summary>
''' This interface and the next two declare no members, unlike SAPI's grammar rule interfaces.
''' </summary>
Public Interface ISpeechGrammarRules
End Interface

Public Interface ISpeechGrammarRule
End Interface

Public Interface ISpeechGrammarRuleState
End Interface

Public Interface ISpeechRecoResult
    ReadOnly Property PhraseInfo As ISpeechPhraseInfo
End Interface

Public Interface ISpeechPhraseInfo
    Function GetText() As String
    ReadOnly Property Properties As ISpeechPhraseProperties
    ReadOnly Property Rule As ISpeechPhraseRule
End Interface

Public Interface ISpeechPhraseProperties
    ReadOnly Property Count As Integer
    Default ReadOnly Property Item(Index As Integer) As ISpeechPhraseProperty
End Interface

Public Interface ISpeechPhraseProperty
    ReadOnly Property Name As String
    ReadOnly Property Value As Object
    ReadOnly Property FirstElement As Integer
    ReadOnly Property NumberOfElements As Integer
End Interface

Public Interface ISpeechPhraseRule
    ReadOnly Property Id As Integer
End Interface

Public Class SpInprocRecognizer
    Implements ISpeechRecognizer, ISpeechRecognizerStatus

    Public Property AudioInput As ISpeechObjectToken Implements ISpeechRecognizer.AudioInput
    Public Property Profile As ISpeechObjectToken Implements ISpeechRecognizer.Profile
    Public Property State As SpeechRecognizerState Implements ISpeechRecognizer.State

    Public ReadOnly Property Status As ISpeechRecognizerStatus Implements ISpeechRecognizer.Status
        Get
            Return Me
        End Get
    End Property

    ''' <summary>The language of the machine's culture.</summary>
    Public ReadOnly Property SupportedLanguages As Integer() Implements ISpeechRecognizerStatus.SupportedLanguages
        Get
            ' This gives the current culture's LCID whatever engine is set. SAPI lists the
            ' languages of the installed recognition engine.
            Return {CultureInfo.CurrentCulture.LCID}
        End Get
    End Property

    Public Function CreateRecoContext() As SpInProcRecoContext Implements ISpeechRecognizer.CreateRecoContext
        Return New SpInProcRecoContext(Me)
    End Function

    ''' <summary>No recogniser profiles exist here.</summary>
    Public Function GetProfiles(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As ISpeechObjectTokens Implements ISpeechRecognizer.GetProfiles
        Return New SpObjectTokens(SpObjectTokenCategory.TokensOf("RecoProfiles"))
    End Function
End Class

Public Class SpInProcRecoContext

    Public Event Recognition(StreamNumber As Integer, StreamPosition As Object, RecognitionType As SpeechRecognitionType, Result As ISpeechRecoResult)
    Public Event FalseRecognition(StreamNumber As Integer, StreamPosition As Object, Result As ISpeechRecoResult)

    Private ReadOnly _recognizer As ISpeechRecognizer

    Friend Sub New(recognizer As ISpeechRecognizer)
        _recognizer = recognizer
    End Sub

    Public ReadOnly Property Recognizer As ISpeechRecognizer
        Get
            Return _recognizer
        End Get
    End Property

    Public Property EventInterests As SpeechRecoEvents

    ''' <summary>
    ''' GrammarId is ignored, and each call gives a new grammar with no link to this context.
    ''' </summary>
    Public Function CreateGrammar(Optional GrammarId As Object = 0) As ISpeechRecoGrammar
        Return New SpRecoGrammar
    End Function

    Private Class SpRecoGrammar
        Implements ISpeechRecoGrammar

        ''' <summary>Reads the grammar file as XML, so a missing or broken grammar raises.</summary>
        Public Sub CmdLoadFromFile(FileName As String, Optional LoadOption As SpeechLoadOption = SpeechLoadOption.SLOStatic) Implements ISpeechRecoGrammar.CmdLoadFromFile
            ' Only XML grammars load, and LoadOption is ignored. A compiled binary grammar file,
            ' which SAPI also accepts, fails to parse here.
            Using s As FileStream = File.OpenRead(FileName)
                XDocument.Load(s)
            End Using
        End Sub

        ''' <summary>With no engine a rule's state changes nothing.</summary>
        Public Sub CmdSetRuleIdState(RuleId As Integer, State As SpeechRuleState) Implements ISpeechRecoGrammar.CmdSetRuleIdState
        End Sub
    End Class
End Class

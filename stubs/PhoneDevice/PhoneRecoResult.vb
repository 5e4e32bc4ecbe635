' Part of the phone device stand-in: what the voice card's recogniser hands over when the caller
' says something. The phrase and the grammar rule id come from the control port (SAY rule|text).
Public Class PhoneRecoResult
    Implements SpeechLib.ISpeechRecoResult, SpeechLib.ISpeechPhraseInfo, SpeechLib.ISpeechPhraseRule

    Private ReadOnly mText As String
    Private ReadOnly mRuleId As Integer

    Public Sub New(ByVal text As String, ByVal ruleId As Integer)
        mText = text
        mRuleId = ruleId
    End Sub

    Public ReadOnly Property PhraseInfo As SpeechLib.ISpeechPhraseInfo Implements SpeechLib.ISpeechRecoResult.PhraseInfo
        Get
            Return Me
        End Get
    End Property

    Public Function GetText() As String Implements SpeechLib.ISpeechPhraseInfo.GetText
        Return mText
    End Function

    ''' <summary>No semantic properties: the phrase is plain text.</summary>
    Public ReadOnly Property Properties As SpeechLib.ISpeechPhraseProperties Implements SpeechLib.ISpeechPhraseInfo.Properties
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Rule As SpeechLib.ISpeechPhraseRule Implements SpeechLib.ISpeechPhraseInfo.Rule
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Id As Integer Implements SpeechLib.ISpeechPhraseRule.Id
        Get
            Return mRuleId
        End Get
    End Property
End Class

' Stand-in for the SAPI 5 speech COM type library (SpeechLib): object tokens and token
' categories. Voices are the ones `espeak-ng --voices` lists; audio outputs and inputs are the
' sound device's default and the ALSA devices in /proc/asound/pcm.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO

Public Interface ISpeechObjectToken
    ReadOnly Property Id As String
    Function GetDescription(Optional Locale As Integer = 0) As String
End Interface

Public Interface ISpeechObjectTokens
    Inherits IEnumerable
    ReadOnly Property Count As Integer
    Function Item(Index As Integer) As ISpeechObjectToken
End Interface

Public Class SpObjectToken
    Implements ISpeechObjectToken

    Private _id As String = ""
    Private _description As String = ""

    ''' <summary>The espeak-ng voice name or the ALSA device name this token stands for.</summary>
    Friend Key As String = ""

    Public Sub New()
    End Sub

    Friend Sub New(id As String, description As String, key As String)
        _id = id
        _description = description
        Me.Key = key
    End Sub

    Public ReadOnly Property Id As String Implements ISpeechObjectToken.Id
        Get
            Return _id
        End Get
    End Property

    Public Function GetDescription(Optional Locale As Integer = 0) As String Implements ISpeechObjectToken.GetDescription
        Return _description
    End Function

    ''' <summary>Makes this token the one of that id in its category; an unknown id raises.</summary>
    Public Sub SetId(Id As String)
        Dim category As String = ""
        Dim at As Integer = Id.IndexOf(SpObjectTokenCategory.TokensPart, StringComparison.OrdinalIgnoreCase)
        If at > 0 Then category = Id.Substring(0, at)
        For Each t As SpObjectToken In SpObjectTokenCategory.TokensOf(category)
            If String.Equals(t.Id, Id, StringComparison.OrdinalIgnoreCase) Then
                _id = t.Id
                _description = t._description
                Key = t.Key
                Exit Sub
            End If
        Next
        Throw New ArgumentException("No object token has the id " & Id)
    End Sub
End Class

Public Class SpObjectTokenCategory

    Friend Const Root As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\"
    Friend Const TokensPart As String = "\Tokens\"

    Private _id As String = ""

    Public ReadOnly Property Id As String
        Get
            Return _id
        End Get
    End Property

    Public Sub SetId(Id As String)
        _id = Id
    End Sub

    ''' <summary>The id of the category's first token, the one used when none is chosen.</summary>
    Public ReadOnly Property [Default] As String
        Get
            Dim list As List(Of SpObjectToken) = TokensOf(_id)
            If list.Count = 0 Then Throw New InvalidOperationException("The token category " & _id & " has no tokens")
            Return list(0).Id
        End Get
    End Property

    Private Shared ReadOnly VoiceTokens As New Lazy(Of List(Of SpObjectToken))(AddressOf ListVoices)

    ''' <summary>The tokens of a category, picked by the last part of its id.</summary>
    Friend Shared Function TokensOf(categoryId As String) As List(Of SpObjectToken)
        Dim name As String = categoryId.TrimEnd("\"c)
        name = name.Substring(name.LastIndexOf("\"c) + 1)
        Select Case name.ToLowerInvariant()
            Case "voices" : Return VoiceTokens.Value
            Case "audiooutput" : Return ListDevices("AudioOutput", "playback")
            Case "audioinput" : Return ListDevices("AudioInput", "capture")
            Case Else : Return New List(Of SpObjectToken)
        End Select
    End Function

    ''' <summary>Voices from `espeak-ng --voices`; the first is the one espeak-ng uses by default ("en").</summary>
    Private Shared Function ListVoices() As List(Of SpObjectToken)
        Dim list As New List(Of SpObjectToken)
        For Each cols As String() In RunVoices("--voices")
            list.Add(New SpObjectToken(Root & "Voices" & TokensPart & cols(1), cols(3), cols(1)))
        Next
        For Each cols As String() In RunVoices("--voices=en")
            Dim i As Integer = list.FindIndex(Function(t) t.Key = cols(1))
            If i > 0 Then
                Dim first As SpObjectToken = list(i)
                list.RemoveAt(i)
                list.Insert(0, first)
            End If
            If i >= 0 Then Exit For
        Next
        Return list
    End Function

    ''' <summary>The rows of an espeak-ng voice listing: priority, language, gender, name, file, ...</summary>
    Private Shared Function RunVoices(args As String) As List(Of String())
        Dim rows As New List(Of String())
        Dim psi As New ProcessStartInfo("espeak-ng", args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            For Each line As String In output.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim cols As String() = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If cols.Length >= 5 AndAlso cols(0) <> "Pty" Then rows.Add(cols)
            Next
        End Using
        Return rows
    End Function

    ''' <summary>The sound device's default, then each ALSA device of that direction.</summary>
    Private Shared Function ListDevices(category As String, direction As String) As List(Of SpObjectToken)
        Dim list As New List(Of SpObjectToken)
        list.Add(New SpObjectToken(Root & category & TokensPart & "default", "Default audio device", "default"))
        ' Lines read "00-00: id : name : playback 1 : capture 1".
        If File.Exists("/proc/asound/pcm") Then
            For Each line As String In File.ReadAllLines("/proc/asound/pcm")
                Dim parts As String() = line.Split(":"c)
                If parts.Length >= 3 AndAlso line.Contains(direction) Then
                    Dim card As String() = parts(0).Trim().Split("-"c)
                    Dim device As String = "plughw:" & CInt(card(0)) & "," & CInt(card(1))
                    list.Add(New SpObjectToken(Root & category & TokensPart & device, parts(2).Trim(), device))
                End If
            Next
        End If
        Return list
    End Function
End Class

''' <summary>A list of tokens as the library hands it out.</summary>
Friend Class SpObjectTokens
    Implements ISpeechObjectTokens

    Private ReadOnly _list As List(Of SpObjectToken)

    Friend Sub New(list As List(Of SpObjectToken))
        _list = list
    End Sub

    Public ReadOnly Property Count As Integer Implements ISpeechObjectTokens.Count
        Get
            Return _list.Count
        End Get
    End Property

    Public Function Item(Index As Integer) As ISpeechObjectToken Implements ISpeechObjectTokens.Item
        Return _list(Index)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function
End Class

Imports System.Runtime.InteropServices

''' <summary>
''' The volume of the wave output device that the speaker plays on (gDeviceID, a waveOut device
''' number from GetWaveID), made for the speaker's start sound. Volume is 0 to 65535, the same value
''' for the left and the right channel. Where the system has no winmm library, the volume is that of
''' the speaker's own wave player (gWavePlayer, 0 to 100).
''' </summary>
Public Class WaveFile

    Private Declare Function waveOutGetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpdwVolume As Integer) As Integer
    Private Declare Function waveOutSetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByVal dwVolume As Integer) As Integer

    Public gDeviceID As Integer
    Public ReadOnly FileName As String

    Private mVolume As Integer = 65535

    Public Sub New(ByVal fname As String)
        FileName = fname
    End Sub

    Public Property Volume() As Integer
        Get
            Dim v As Integer
            Try
                If waveOutGetVolume(gDeviceID, v) = 0 Then
                    Return v And &HFFFF
                End If
            Catch ex As DllNotFoundException
                If gWavePlayer IsNot Nothing Then Return gWavePlayer.VolumeGet * 655
            Catch ex As EntryPointNotFoundException
                If gWavePlayer IsNot Nothing Then Return gWavePlayer.VolumeGet * 655
            End Try
            Return mVolume
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then value = 0
            If value > 65535 Then value = 65535
            mVolume = value
            Try
                waveOutSetVolume(gDeviceID, (value << 16) Or value)
            Catch ex As DllNotFoundException
                If gWavePlayer IsNot Nothing Then gWavePlayer.VolumeSet(CInt(Math.Round(value / 655)))
            Catch ex As EntryPointNotFoundException
                If gWavePlayer IsNot Nothing Then gWavePlayer.VolumeSet(CInt(Math.Round(value / 655)))
            End Try
        End Set
    End Property

End Class

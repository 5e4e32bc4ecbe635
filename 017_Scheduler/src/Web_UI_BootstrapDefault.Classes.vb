' Holds private helpers and data shapes for the page builder: outcome codes for adding a user, a
' routine that syncs one device misc bit with a posted form, and plain classes for a settings post
' with its view changes.
Imports System.Collections.Specialized
Imports System.Management
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports PageBuilderAndMenu
Imports Scheduler.Classes

Partial Public Class Web_UI_BootstrapDefault

    Inherits clsPageBuilder

#Region "Classes"
    Private Enum UserAddError
        USER_ADD_OK = 1
        USER_EXISTS = 2
        USER_ADD_FAIL = 3
    End Enum

#End Region

    ''' <summary>
    ''' Bit 4 reads field "dvmisc_4": any non-empty value sets the bit, a missing or empty one
    ''' clears it, and a bit already in that state is left alone.
    ''' </summary>
    Private Sub SetClearDvMisc(ByRef dv As DeviceClass, bit As Integer, ByRef parts As NameValueCollection)
        Try
            If Not Global_Utils.StringIsNullOrEmpty(parts("dvmisc_" & bit.ToString())) Then
                If Not dv.dvMISC_Check(bit) Then dv.dvMISC_Set(bit)
            Else
                If dv.dvMISC_Check(bit) Then dv.dvMISC_Clear(bit)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Friend Class SettingsPostData
        Public plugid As String
        Public devRef As Integer
        Public buttonId As String
        ''' <summary>
        ''' Each change names its page, control id, a numeric type and an untyped value.
        ''' </summary>
        Public changes As JuiViewChange()
    End Class

    Friend Class JuiViewChange
        Public PageId As String
        Public Id As String
        Public Type As Integer
        Public Value As Object
    End Class

End Class

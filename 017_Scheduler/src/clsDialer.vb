' Wraps the WinINet functions for checking whether the machine is online and for dialing and
' hanging up named dial-up connections. DialConnection dials a connection name and stores the
' handle WinINet returns under that name in a private Collection. Disconnect later looks the name
' up there to hang up with that handle and then drops the record. So a connection can only be hung
' up through this instance after it has been dialed through it. Failures inside the dial and
' hang-up calls are written to the monitor log through WriteMon rather than thrown.
Option Explicit On

Imports System.Runtime.InteropServices

Public Class clsDialer

    Private Const ERROR_SUCCESS = 0

    Private Const ERROR_INVALID_PARAMETER = 135

    ''' <summary>
    ''' Pairs a connection name with the handle that InternetDial filled in, which InternetHangUp
    ''' needs later.
    ''' </summary>
    Private Structure dialconns
        Public cn_num As Integer
        Public cn_name As String
    End Structure

    ''' <summary>
    ''' Keyed by connection name. Dialing a name that is already stored replaces the stored record
    ''' with the newly dialed connection.
    ''' </summary>
    Dim connections As New Collection()
    Private Enum Flags
        INTERNET_CONNECTION_MODEM = &H1
        INTERNET_CONNECTION_LAN = &H2
        INTERNET_CONNECTION_PROXY = &H4
        INTERNET_RAS_INSTALLED = &H10
    End Enum


    Private Declare Ansi Function InternetGetConnectedState Lib "wininet.dll" _
  (ByRef lpdwFlags As Integer, _
   ByVal dwReserved As Integer) As Boolean

    Private Enum DialUpOptions
        INTERNET_DIAL_UNATTENDED = &H8000
        INTERNET_DIAL_SHOW_OFFLINE = &H4000
        INTERNET_DIAL_FORCE_PROMPT = &H2000
    End Enum

    Private Declare Ansi Function InternetDial Lib "Wininet.dll" _
       (ByVal hwndParent As IntPtr, _
       ByVal lpszConnectoid As String, _
       ByVal dwFlags As Integer, _
       ByRef lpdwConnection As Integer, _
       ByVal dwReserved As Integer) _
     As Integer

    Private Declare Ansi Function InternetHangUp Lib "Wininet.dll" _
      (ByVal lpdwConnection As Integer, _
      ByVal dwReserved As Integer) _
        As Integer

    Public Function IsDialUpConnected() As Boolean

        Dim strInternetConnectionDetails As Integer

        ' The API returns False when no connection is reported, and then the flags are never
        ' inspected.
        If InternetGetConnectedState(strInternetConnectionDetails, 0) Then

            ' Only the modem bit decides the result: flags of &H12 (LAN plus RAS installed) give
            ' &H12 And &H1 = 0, so False.
            If (strInternetConnectionDetails And _
                Flags.INTERNET_CONNECTION_MODEM) _
                Then

                Return True

            Else
                Return False
            End If

        End If

        Return False

    End Function

    Public Function IsConnected() As Boolean

        Dim lngFlags As Integer

        ' Every branch inside returns True, so the result depends only on whether
        ' InternetGetConnectedState succeeds.
        If InternetGetConnectedState(lngFlags, 0) Then

            If (lngFlags And Flags.INTERNET_CONNECTION_LAN) = _
              Flags.INTERNET_CONNECTION_LAN Then

                Return True

            ElseIf lngFlags And Flags.INTERNET_CONNECTION_MODEM Then

                Return True

            ElseIf lngFlags And Flags.INTERNET_CONNECTION_PROXY Then

                Return True
            Else
                Return True
            End If

        Else
            Return False
        End If

    End Function

    Public Function DialConnection(ByVal connection_name As String) As Boolean

        Dim Result As Integer
        Dim cnnumber As Integer
        ' The window handle is never assigned, so IntPtr.Zero is passed as the parent window.
        Dim hwnd As IntPtr

        Try
            ' The unattended flag asks WinINet to dial without prompting, and cnnumber receives
            ' the connection handle.
            Result = InternetDial(hwnd, connection_name, DialUpOptions.INTERNET_DIAL_UNATTENDED, cnnumber, 0)

            If Result = ERROR_SUCCESS Then
                Dim cnrec As dialconns
                cnrec.cn_name = connection_name
                cnrec.cn_num = cnnumber
                Try
                    ' Removing an existing key first keeps Add from throwing on a name dialed
                    ' twice; VB Collection keys also match regardless of letter case.
                    If connections.Contains(connection_name) Then connections.Remove(connection_name)
                    connections.Add(cnrec, connection_name)
                Catch ex As Exception

                End Try
                Return True

            Else

                Return False

            End If
        Catch ex As Exception
            ' No Return follows, so an exception makes the function return the Boolean default,
            ' False.
            WriteMon("Error", "In DialConnection:" + ex.Message, "")
        End Try
    End Function

    Public Sub Disconnect(ByVal connection_name As String)
        Dim rescode As Integer

        Dim cnrec As New dialconns
        Dim fnd As Boolean = False
        ' Items come back as boxed dialconns values; after Exit For, cnrec holds the match, which
        ' is compared case-insensitively.
        For Each cnrec In connections
            If cnrec.cn_name.ToLower = connection_name.ToLower Then
                fnd = True
                Exit For
            End If
        Next
        If fnd = False Then Exit Sub
        Try
            rescode = InternetHangUp(cnrec.cn_num, 0)

        Catch ex As Exception
            WriteMon("error", "In Disconnect:" + ex.Message, "")
        End Try

        Try
            ' The record was stored under its name as key, so removing by cn_name drops it even if
            ' the hang-up call failed.
            connections.Remove(cnrec.cn_name)

        Catch ex As Exception
            WriteMon("Error", "In Disconnect:" + ex.Message, "")

        End Try


    End Sub

End Class

''' <summary>
''' Shows an About dialog with a splash background, the running assembly's file version, an edition
''' label and an optional license ID and password. ShowAbout stores the two strings in the public
''' fields and then opens the form modally, so the Load handler can read them. Any exception while
''' loading is reported in one message box instead of closing the dialog.
''' </summary>
Public Class About

    Public sLicense As String
    Public sPassword As String

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ver As String = ""

        Try

            ' A CustomSplash.bmp in the application folder takes precedence over the embedded
            ' splash image.
            Dim sFile As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\CustomSplash.bmp"
            If My.Computer.FileSystem.FileExists(sFile) Then
                MyBase.BackgroundImage = New Bitmap(sFile)
            Else
                MyBase.BackgroundImage = Me.GetEmbeddedImage("LannoNor.hs_PRO_splash_screen-1.bmp")
            End If
            ver = System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & _
                  System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart & "." & _
                  System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart & "." & _
                  System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart

            Me.LblVer.Text = ver
            Me.LblVer.BackColor = Color.Transparent
            Me.LblEdition.Text = "Pro Edition"
            Me.LblEdition.BackColor = Color.Transparent

            Me.lblLicense.BackColor = Color.Transparent
            Me.lblPassword.BackColor = Color.Transparent


            ' A whitespace-only ID counts as empty, and the password line appears only when an ID
            ' is shown.
            If sLicense.Trim.Length > 0 Then
                lblLicense.Text = "ID: " & sLicense
                If sPassword.Trim.Length > 0 Then
                    lblPassword.Text = "Pass: " & sPassword
                End If
            End If

        Catch ex As Exception
            MsgBox("Error displaying About information: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Public Sub ShowAbout(ByVal sLic As String, ByVal sPass As String)
        sLicense = sLic
        sPassword = sPass
        Me.ShowDialog()
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Returns Nothing when the resource name is not found or cannot be read, because the Bitmap
    ''' constructor's exception is swallowed.
    ''' </summary>
    Function GetEmbeddedImage(ByVal strName As String) As Bitmap

        Try
            Dim iStream As IO.Stream
            iStream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName)
            Return New Bitmap(iStream)
        Catch ex As Exception

        End Try

        Return Nothing

    End Function

End Class

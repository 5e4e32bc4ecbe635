' Splash form that shows a background image and the running assembly's four-part file version. It
' closes itself after eight seconds or on the first mouse click. A CustomSplash.bmp placed beside
' the executable replaces the embedded default image.
Imports System.IO
Imports System.Reflection
Imports System.Resources
Public Class FrmSplash
    Inherits System.Windows.Forms.Form

    Private WithEvents CloseTimer As New System.Windows.Forms.Timer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' set up the timer
        CloseTimer.Interval = 8000
        ' The timer is enabled in the constructor, so the countdown starts when the form is
        ' created, not when it is shown.
        CloseTimer.Enabled = True

    End Sub

    Private Sub CloseTimer_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseTimer.Tick
        ' Disabling the timer before Close stops another Tick from reaching the closing form.
        Me.CloseTimer.Enabled = False
        Me.Close()
    End Sub

    Private Sub FrmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sVer As String = ""
        Try
            Dim pathFn As String
            ' BaseDirectory ends with a separator, so GetDirectoryName trims it before the file
            ' name is appended.
            pathFn = Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory) & "\CustomSplash.bmp"


            If My.Computer.FileSystem.FileExists(pathFn) Then
                Me.BackgroundImage = New Bitmap(pathFn)
            Else
                ' A missing resource yields Nothing here, which leaves the form without a
                ' background instead of raising an error.
                Me.BackgroundImage = CType(GetEmbeddedImage("LannoNor.hs_PRO_splash_screen-1.bmp"), System.Drawing.Image)
            End If

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try

        ' get the version info from the running version of the program
        sVer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart
        ' The version is built from the file's major, minor, build and private parts, giving text
        ' such as 3.2.0.15.
        LblVer.Text = sVer
        LblVer.BackColor = Color.Transparent
        LblEdition.Text = "PRO Edition"
        LblEdition.BackColor = Color.Transparent
    End Sub

    Private Sub LblVer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LblVer.Click

    End Sub

    Public Function GetEmbeddedImage(ByVal strName As String) As System.Drawing.Bitmap

        Try
            ' If the name matches no resource, GetManifestResourceStream gives Nothing and the
            ' Bitmap constructor throws. The catch then turns that failure into a Nothing result.
            Return New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName))
        Catch ex As Exception

        End Try
        Return Nothing


    End Function

    Private Sub FrmSplash_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        Me.CloseTimer.Enabled = False
        Me.Close()
    End Sub
End Class

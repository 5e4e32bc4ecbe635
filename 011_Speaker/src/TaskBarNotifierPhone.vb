''' <summary>
''' The speaker's pop-up balloon: a small window without a frame at the bottom right of the screen
''' that appears over timeToShow ms, stays timeToStay ms and disappears over timeToHide ms. It is
''' drawn on the background bitmap (its transparency colour left out) with the title in
''' TitleRectangle and the text in TextRectangle, and a close bitmap that hides it when clicked.
''' Without bitmaps it is a plain panel of its default size.
''' </summary>
Public Class TaskBarNotifierPhone
    Inherits System.Windows.Forms.Form

    Private Enum TaskbarStates
        Hidden = 0
        Appearing = 1
        Visible = 2
        Disappearing = 3
    End Enum

    Public NormalTitleColor As Color = Color.Green
    Public NormalContentColor As Color = Color.Black
    Public NormalTitleFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Public NormalContentFont As New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
    Public TitleRectangle As New Rectangle(5, 2, 220, 22)
    Public TextRectangle As New Rectangle(5, 26, 220, 60)
    Public TextClickEnabled As Boolean = True
    Public TitleClickEnabled As Boolean = True

    Private mBackground As Bitmap
    Private mClose As Bitmap
    Private mClosePos As Point
    Private mTitle As String = ""
    Private mText As String = ""
    Private mState As TaskbarStates = TaskbarStates.Hidden
    Private mStay As Integer
    Private mStepShow As Double
    Private mStepHide As Double
    Private WithEvents mTimer As New System.Windows.Forms.Timer

    Private Const TIMER_STEP As Integer = 20

    Public Sub New()
        MyBase.New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = New Size(230, 100)
        Me.BackColor = SystemColors.Info
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The background: the window takes the bitmap's size, and the parts in transparencyColor are
    ''' not shown.
    ''' </summary>
    Public Sub SetBackgroundBitmap(ByVal image As Bitmap, ByVal transparencyColor As Color)
        mBackground = image
        Me.Size = image.Size
        Me.TransparencyKey = transparencyColor
        Me.BackColor = transparencyColor
        Invalidate()
    End Sub

    ''' <summary>The close button, drawn at position; its transparencyColor parts are not drawn.</summary>
    Public Sub SetCloseBitmap(ByVal image As Bitmap, ByVal transparencyColor As Color, ByVal position As Point)
        image.MakeTransparent(transparencyColor)
        mClose = image
        mClosePos = position
        Invalidate()
    End Sub

    ''' <summary>
    ''' Shows the balloon with this title and text; a balloon already shown gets the new text and
    ''' stays for timeToStay from now.
    ''' </summary>
    Public Overloads Sub Show(ByVal strTitle As String, ByVal strContent As String, ByVal nTimeToShow As Integer, ByVal nTimeToStay As Integer, ByVal nTimeToHide As Integer)
        mTitle = If(strTitle, "")
        mText = If(strContent, "")
        mStay = Math.Max(nTimeToStay, 0)
        mStepShow = TIMER_STEP / Math.Max(nTimeToShow, TIMER_STEP)
        mStepHide = TIMER_STEP / Math.Max(nTimeToHide, TIMER_STEP)

        Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
        Me.Location = New Point(wa.Right - Me.Width - 2, wa.Bottom - Me.Height - 2)
        Invalidate()

        mTimer.Stop()
        If mState = TaskbarStates.Hidden Then
            Me.Opacity = 0
            MyBase.Show()
            mState = TaskbarStates.Appearing
            mTimer.Interval = TIMER_STEP
        Else
            Me.Opacity = 1
            mState = TaskbarStates.Visible
            mTimer.Interval = Math.Max(mStay, 1)
        End If
        mTimer.Start()
    End Sub

    ''' <summary>Hides the balloon at once.</summary>
    Public Overloads Sub Hide()
        mTimer.Stop()
        mState = TaskbarStates.Hidden
        MyBase.Hide()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        Select Case mState
            Case TaskbarStates.Appearing
                If Me.Opacity + mStepShow >= 1 Then
                    Me.Opacity = 1
                    mState = TaskbarStates.Visible
                    mTimer.Interval = Math.Max(mStay, 1)
                Else
                    Me.Opacity += mStepShow
                End If
            Case TaskbarStates.Visible
                mState = TaskbarStates.Disappearing
                mTimer.Interval = TIMER_STEP
            Case TaskbarStates.Disappearing
                If Me.Opacity - mStepHide <= 0 Then
                    Hide()
                Else
                    Me.Opacity -= mStepHide
                End If
            Case Else
                mTimer.Stop()
        End Select
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        If mBackground IsNot Nothing Then
            g.DrawImage(mBackground, 0, 0, mBackground.Width, mBackground.Height)
        Else
            g.Clear(Me.BackColor)
            g.DrawRectangle(Pens.Gray, 0, 0, Me.Width - 1, Me.Height - 1)
        End If
        If mClose IsNot Nothing Then
            g.DrawImage(mClose, mClosePos.X, mClosePos.Y, mClose.Width, mClose.Height)
        End If
        Using sf As New StringFormat
            sf.Trimming = StringTrimming.EllipsisWord
            Using b As New SolidBrush(NormalTitleColor)
                g.DrawString(mTitle, NormalTitleFont, b, TitleRectangle, sf)
            End Using
            Using b As New SolidBrush(NormalContentColor)
                g.DrawString(mText, NormalContentFont, b, TextRectangle, sf)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If mClose IsNot Nothing Then
            If New Rectangle(mClosePos, mClose.Size).Contains(e.Location) Then
                Hide()
                Exit Sub
            End If
        End If
        ' A click on an enabled title or text area, or anywhere else, puts the balloon away.
        If TitleRectangle.Contains(e.Location) AndAlso Not TitleClickEnabled Then Exit Sub
        If TextRectangle.Contains(e.Location) AndAlso Not TextClickEnabled Then Exit Sub
        Hide()
    End Sub

End Class

''' <summary>
''' Shows the license text from an RTF file. Agreeing closes the form, while disagreeing or a load
''' failure ends the whole application at once.
''' </summary>
Public Class LicenseForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub ButtonIAgree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonIAgree.Click
        Me.Close()
    End Sub

    Private Sub ButtonIDisagree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonIDisagree.Click
        End
    End Sub

    Private Sub lic_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The path is built from the current working directory, so it depends on where the
            ' process was started.
            LicenseTextBox.LoadFile(System.Environment.CurrentDirectory & "\license.rtf")
        Catch ex As Exception
            MsgBox("Fatal error, cannot find license file, exiting.")
            End
        End Try
    End Sub

End Class

Partial Class FrmSplash
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents LblVer As System.Windows.Forms.Label
    Friend WithEvents LblEdition As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblVer = New System.Windows.Forms.Label
        Me.LblEdition = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'LblVer
        '
        Me.LblVer.BackColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.LblVer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblVer.ForeColor = System.Drawing.Color.White
        Me.LblVer.Location = New System.Drawing.Point(393, 213)
        Me.LblVer.Name = "LblVer"
        Me.LblVer.Size = New System.Drawing.Size(66, 17)
        Me.LblVer.TabIndex = 1
        '
        'LblEdition
        '
        Me.LblEdition.BackColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.LblEdition.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblEdition.ForeColor = System.Drawing.Color.White
        Me.LblEdition.Location = New System.Drawing.Point(12, 213)
        Me.LblEdition.Name = "LblEdition"
        Me.LblEdition.Size = New System.Drawing.Size(96, 17)
        Me.LblEdition.TabIndex = 0
        '
        'FrmSplash
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoSize = True
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(471, 287)
        Me.ControlBox = False
        Me.Controls.Add(Me.LblEdition)
        Me.Controls.Add(Me.LblVer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSplash"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FrmSplash"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class

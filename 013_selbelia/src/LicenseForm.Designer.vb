Partial Class LicenseForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ButtonIAgree As System.Windows.Forms.Button
    Friend WithEvents ButtonIDisagree As System.Windows.Forms.Button
    Friend WithEvents LicenseTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents MessageLabel As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(LicenseForm))
        Me.ButtonIAgree = New System.Windows.Forms.Button
        Me.ButtonIDisagree = New System.Windows.Forms.Button
        Me.LicenseTextBox = New System.Windows.Forms.RichTextBox
        Me.MessageLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ButtonIAgree
        '
        Me.ButtonIAgree.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonIAgree.Location = New System.Drawing.Point(280, 256)
        Me.ButtonIAgree.Name = "ButtonIAgree"
        Me.ButtonIAgree.Size = New System.Drawing.Size(74, 22)
        Me.ButtonIAgree.TabIndex = 3
        Me.ButtonIAgree.Text = "I Agree"
        '
        'ButtonIDisagree
        '
        Me.ButtonIDisagree.Location = New System.Drawing.Point(192, 256)
        Me.ButtonIDisagree.Name = "ButtonIDisagree"
        Me.ButtonIDisagree.Size = New System.Drawing.Size(74, 22)
        Me.ButtonIDisagree.TabIndex = 2
        Me.ButtonIDisagree.Text = "I Disagree"
        '
        'LicenseTextBox
        '
        Me.LicenseTextBox.Location = New System.Drawing.Point(5, 32)
        Me.LicenseTextBox.Name = "LicenseTextBox"
        Me.LicenseTextBox.Size = New System.Drawing.Size(531, 216)
        Me.LicenseTextBox.TabIndex = 1
        Me.LicenseTextBox.Text = ""
        '
        'MessageLabel
        '
        Me.MessageLabel.Location = New System.Drawing.Point(5, 5)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(531, 16)
        Me.MessageLabel.TabIndex = 0
        Me.MessageLabel.Text = "You must agree to the license agreement in order to install this software"
        '
        'LicenseForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(544, 286)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.LicenseTextBox)
        Me.Controls.Add(Me.ButtonIDisagree)
        Me.Controls.Add(Me.ButtonIAgree)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "License Agreement"
        Me.ResumeLayout(False)

    End Sub

End Class

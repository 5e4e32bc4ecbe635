<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDevicesGrid
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDevicesGrid))
        Me.grdDevices = New System.Windows.Forms.DataGridView
        Me.colLocation2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colLocation = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDevRef = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colAddress = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colCode = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colInterface = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.btnSaveDevices = New System.Windows.Forms.Button
        Me.btnCloseDevicesForm = New System.Windows.Forms.Button
        Me.dlgCsvFolder = New System.Windows.Forms.FolderBrowserDialog
        CType(Me.grdDevices, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdDevices
        '
        Me.grdDevices.AllowUserToAddRows = False
        Me.grdDevices.AllowUserToDeleteRows = False
        Me.grdDevices.AllowUserToOrderColumns = True
        Me.grdDevices.AllowUserToResizeRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.grdDevices.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDevices.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdDevices.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdDevices.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colLocation2, Me.colLocation, Me.colName, Me.colDevRef, Me.colAddress, Me.colCode, Me.colType, Me.colInterface})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDevices.DefaultCellStyle = DataGridViewCellStyle3
        Me.grdDevices.Location = New System.Drawing.Point(1, 63)
        Me.grdDevices.MultiSelect = False
        Me.grdDevices.Name = "grdDevices"
        Me.grdDevices.RowHeadersVisible = False
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDevices.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdDevices.RowTemplate.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.grdDevices.RowTemplate.DefaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDevices.RowTemplate.Height = 20
        Me.grdDevices.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDevices.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDevices.Size = New System.Drawing.Size(1010, 1040)
        Me.grdDevices.TabIndex = 0
        '
        'colLocation2
        '
        Me.colLocation2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colLocation2.HeaderText = "Location2"
        Me.colLocation2.Name = "colLocation2"
        Me.colLocation2.Width = 160
        '
        'colLocation
        '
        Me.colLocation.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colLocation.HeaderText = "Location"
        Me.colLocation.Name = "colLocation"
        Me.colLocation.Width = 147
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.Width = 117
        '
        'colDevRef
        '
        Me.colDevRef.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDevRef.HeaderText = "Dev Ref"
        Me.colDevRef.Name = "colDevRef"
        Me.colDevRef.Width = 141
        '
        'colAddress
        '
        Me.colAddress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colAddress.HeaderText = "Address"
        Me.colAddress.Name = "colAddress"
        Me.colAddress.Width = 143
        '
        'colCode
        '
        Me.colCode.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colCode.HeaderText = "Code"
        Me.colCode.Name = "colCode"
        Me.colCode.Width = 112
        '
        'colType
        '
        Me.colType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colType.HeaderText = "Dev Type"
        Me.colType.Name = "colType"
        Me.colType.Width = 157
        '
        'colInterface
        '
        Me.colInterface.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colInterface.HeaderText = "Interface"
        Me.colInterface.Name = "colInterface"
        Me.colInterface.Width = 149
        '
        'btnSaveDevices
        '
        Me.btnSaveDevices.Location = New System.Drawing.Point(13, 13)
        Me.btnSaveDevices.Name = "btnSaveDevices"
        Me.btnSaveDevices.Size = New System.Drawing.Size(215, 44)
        Me.btnSaveDevices.TabIndex = 1
        Me.btnSaveDevices.Text = "Save to File"
        Me.btnSaveDevices.UseVisualStyleBackColor = True
        '
        'btnCloseDevicesForm
        '
        Me.btnCloseDevicesForm.Location = New System.Drawing.Point(407, 13)
        Me.btnCloseDevicesForm.Name = "btnCloseDevicesForm"
        Me.btnCloseDevicesForm.Size = New System.Drawing.Size(100, 44)
        Me.btnCloseDevicesForm.TabIndex = 2
        Me.btnCloseDevicesForm.Text = "Close"
        Me.btnCloseDevicesForm.UseVisualStyleBackColor = True
        '
        'dlgCsvFolder
        '
        Me.dlgCsvFolder.Description = "Enter Folder to Save CSV File "
        Me.dlgCsvFolder.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'frmDevicesGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(921, 1115)
        Me.Controls.Add(Me.btnCloseDevicesForm)
        Me.Controls.Add(Me.btnSaveDevices)
        Me.Controls.Add(Me.grdDevices)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDevicesGrid"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "HS Devices"
        CType(Me.grdDevices, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grdDevices As System.Windows.Forms.DataGridView
    Friend WithEvents btnSaveDevices As System.Windows.Forms.Button
    Friend WithEvents btnCloseDevicesForm As System.Windows.Forms.Button
    Friend WithEvents colLocation2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLocation As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDevRef As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAddress As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colInterface As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dlgCsvFolder As System.Windows.Forms.FolderBrowserDialog
End Class

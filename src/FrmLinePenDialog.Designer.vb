Partial Class FrmLinePenDialog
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

    Friend WithEvents cmbWidth As System.Windows.Forms.ComboBox
    Friend WithEvents txtColor As System.Windows.Forms.TextBox
    Friend WithEvents chkShowArrow As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbWidth = New System.Windows.Forms.ComboBox
        Me.txtColor = New System.Windows.Forms.TextBox
        Me.chkShowArrow = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmbWidth
        '
        Me.cmbWidth.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "8", "10"})
        Me.cmbWidth.Location = New System.Drawing.Point(12, 12)
        Me.cmbWidth.Name = "cmbWidth"
        Me.cmbWidth.Size = New System.Drawing.Size(80, 21)
        Me.cmbWidth.TabIndex = 0
        '
        'txtColor
        '
        Me.txtColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.txtColor.Location = New System.Drawing.Point(104, 12)
        Me.txtColor.Name = "txtColor"
        Me.txtColor.ReadOnly = True
        Me.txtColor.Size = New System.Drawing.Size(80, 20)
        Me.txtColor.TabIndex = 1
        '
        'chkShowArrow
        '
        Me.chkShowArrow.Location = New System.Drawing.Point(12, 44)
        Me.chkShowArrow.Name = "chkShowArrow"
        Me.chkShowArrow.Size = New System.Drawing.Size(172, 24)
        Me.chkShowArrow.TabIndex = 2
        Me.chkShowArrow.Text = "Show arrow"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(28, 80)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(109, 80)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'FrmLinePenDialog
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(196, 115)
        Me.Controls.Add(Me.cmbWidth)
        Me.Controls.Add(Me.txtColor)
        Me.Controls.Add(Me.chkShowArrow)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLinePenDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Line Style"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

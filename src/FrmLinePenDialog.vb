''' <summary>
''' Asks for a line's width, colour and arrow. The caller reads cmbWidth, txtColor and
''' chkShowArrow after ShowDialog, or calls Execute.
''' </summary>
Public Class FrmLinePenDialog

    ''' <summary>
    ''' Presets the three controls to the line's current pen width, colour and arrow setting.
    ''' </summary>
    Public Sub New(ByVal width As Integer, ByVal color As Color, ByVal showArrow As Boolean)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        cmbWidth.Text = width.ToString()
        txtColor.BackColor = color
        chkShowArrow.Checked = showArrow
    End Sub

    ''' <summary>
    ''' Shows the dialog with the given values. On OK the chosen ones are written back; either way
    ''' a new pen of the resulting colour and width is returned.
    ''' </summary>
    Public Shared Function Execute(ByRef width As Integer, ByRef color As Color, ByRef showArrow As Boolean) As Pen
        Dim frm As New FrmLinePenDialog(width, color, showArrow)
        If frm.ShowDialog() = DialogResult.OK Then
            width = CInt(frm.cmbWidth.Text)
            color = frm.txtColor.BackColor
            showArrow = frm.chkShowArrow.Checked
        End If
        frm.Dispose()
        Return New Pen(color, width)
    End Function

    Private Sub txtColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtColor.Click
        Dim dlg As New ColorDialog
        dlg.Color = txtColor.BackColor
        If dlg.ShowDialog() = DialogResult.OK Then
            txtColor.BackColor = dlg.Color
        End If
    End Sub

End Class

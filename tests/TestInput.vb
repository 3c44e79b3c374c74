Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the controls as Windows Forms would: a mouse press through the control's own OnMouseDown,
''' a drop through the canvas's OnDragDrop, and a dialog answered from a timer while it is shown.
''' </summary>
Module TestInput

    Public Sub Press(ByVal c As Control, ByVal x As Integer, ByVal y As Integer)
        ' Two presses within 300 ms would count as a double click.
        Threading.Thread.Sleep(350)
        Invoke(c, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Public Sub Drop(ByVal canvas As Control, ByVal dragged As Control, ByVal effect As DragDropEffects, ByVal screenX As Integer, ByVal screenY As Integer)
        Invoke(canvas, "OnDragDrop", New DragEventArgs(New DataObject(dragged), 0, screenX, screenY, effect, effect))
    End Sub

    Private Sub Invoke(ByVal c As Control, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {e})
    End Sub

    ''' <summary>
    ''' Once a line style dialog is open, sets its width and colour and presses its AcceptButton.
    ''' </summary>
    Public Sub AnswerLineStyle(ByVal width As String, ByVal color As Color)
        Dim t As New Timer
        t.Interval = 100
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is Chronos.CPM.Controls.FrmLinePenDialog AndAlso f.Visible Then
                                       t.Stop()
                                       f.Controls("cmbWidth").Text = width
                                       f.Controls("txtColor").BackColor = color
                                       f.AcceptButton.PerformClick()
                                       Return
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

End Module

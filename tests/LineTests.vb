Imports System.Drawing.Drawing2D
Imports Chronos.CPM.Controls

Public Class LineTests

    <Fact>
    Public Sub ClicksInEditPointsModeAddSegmentsAndUndoRemovesThem()
        Dim canvas As New PCanvas
        Dim line As New PLine
        canvas.Controls.Add(line)
        line.Size = New Size(200, 100)

        ' In edit-points mode each press adds a point. After these two presses the region covers
        ' (60,65) and the horizontal segment from (20,80) to (180,80), but not the far corner
        ' (190,5).
        line.mnuEditPoints_Click(Nothing, EventArgs.Empty)
        Press(line, 20, 80)
        Press(line, 180, 80)

        Assert.True(line.Region.IsVisible(60, 65))
        Assert.True(line.Region.IsVisible(100, 80))
        Assert.False(line.Region.IsVisible(190, 5))

        ' Undo drops the last segment: (100,80) leaves the region while (60,65) on the earlier
        ' part stays.
        line.mnuUndoLine_Click(Nothing, EventArgs.Empty)
        Assert.True(line.Region.IsVisible(60, 65))
        Assert.False(line.Region.IsVisible(100, 80))

        ' The last segment is painted with the arrow, then again once the arrow is turned off.
        line.DrawToBitmap(New Bitmap(200, 100), New Rectangle(0, 0, 200, 100))
        Assert.Equal(LineCap.ArrowAnchor, line.PenStyle.EndCap)
        line.ShowArrowAnchor = False
        line.DrawToBitmap(New Bitmap(200, 100), New Rectangle(0, 0, 200, 100))
        Assert.Equal(LineCap.Flat, line.PenStyle.EndCap)

        ' Choosing Resize from Edit mode and pressing once leaves the line back in Edit mode.
        line.mode = PLine.Operation_Mode.Edit
        line.mnuResize_Click(Nothing, EventArgs.Empty)
        Press(line, 50, 50)
        Assert.Equal(PLine.Operation_Mode.Edit, line.mode)
    End Sub

    <Fact>
    Public Sub ChangeStyleTakesDialogWidthAndColour()
        Dim line As New PLine
        ' The timer is started before the modal dialog opens. ShowDialog's message loop then runs
        ' its tick, which enters "4" and red and presses OK.
        AnswerLineStyle("4", Color.Red)

        line.mnuChangeLineStyle_Click(Nothing, EventArgs.Empty)

        ' Pen.Width is a Single. Colours are compared through ToArgb because Color equality also
        ' compares names, so Color.Red would not equal an unnamed red.
        Assert.Equal(4.0F, line.PenStyle.Width)
        Assert.Equal(Color.Red.ToArgb(), line.PenStyle.Color.ToArgb())
    End Sub

    <Fact>
    Public Sub PenEditorReturnsDialogPenForArrowPen()
        Dim pen As New Pen(Color.Black, 1)
        pen.EndCap = LineCap.ArrowAnchor
        AnswerLineStyle("3", Color.Blue)

        ' The context and provider are Nothing. The returned pen takes the dialog's width and
        ' colour but keeps the input pen's arrow end cap.
        Dim result As Pen = New PLine.PenEditor().EditValue(Nothing, Nothing, pen)

        Assert.Equal(3.0F, result.Width)
        Assert.Equal(Color.Blue.ToArgb(), result.Color.ToArgb())
        Assert.Equal(LineCap.ArrowAnchor, result.EndCap)
    End Sub

End Class

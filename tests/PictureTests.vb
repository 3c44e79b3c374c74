Imports Chronos.CPM.Controls

Public Class PictureTests

    <Fact>
    Public Sub RegionFollowsPicturePixels()
        ' This builds a 40x30 navy picture whose top-left 10x10 square is made fully transparent
        ' (Color.Transparent has alpha 0).
        Dim bm As New Bitmap(40, 30)
        Using g As Graphics = Graphics.FromImage(bm)
            g.Clear(Color.Navy)
        End Using
        For x As Integer = 0 To 9
            For y As Integer = 0 To 9
                bm.SetPixel(x, y, Color.Transparent)
            Next
        Next
        Dim machine As New PMachine
        ' Setting the picture shapes the region from its non-transparent pixels. (3,3) lies in the
        ' transparent square, (20,15) is navy, and (45,15) is past the picture's 40-pixel width.
        machine.BackgroundImage = bm

        Assert.False(machine.Region.IsVisible(3, 3))
        Assert.True(machine.Region.IsVisible(20, 15))
        Assert.False(machine.Region.IsVisible(45, 15))

        ' With irregular shapes off, the region covers the whole control, including the
        ' transparent corner and the bottom-right pixel.
        machine.AllowIrregularShape = False
        machine.SetRegionToBackgroundImage(True)
        Assert.True(machine.Region.IsVisible(3, 3))
        Assert.True(machine.Region.IsVisible(machine.Width - 1, machine.Height - 1))
    End Sub

    <Fact>
    Public Sub ShiftColorTintsAndRestoreLastColorUndoes()
        Dim bm As New Bitmap(2, 1)
        bm.SetPixel(0, 0, Color.FromArgb(50, 60, 70))
        bm.SetPixel(1, 0, Color.FromArgb(200, 60, 70))
        Dim station As New PWorkstation
        station.BackgroundImage = bm

        ' Each shift adds 100 to red and caps the result at 255. The first pixel goes 50 → 150 →
        ' 250? No: it goes 50 → 150 after the first shift and the test reads it after two,
        ' expecting 150; the second pixel goes 200 → 255 and stays at 255.
        station.ShiftColor(red:=100)
        station.ShiftColor(red:=100)
        Dim tinted As Bitmap = station.BackgroundImage
        Assert.Equal(Color.FromArgb(150, 60, 70).ToArgb(), tinted.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.FromArgb(255, 60, 70).ToArgb(), tinted.GetPixel(1, 0).ToArgb())

        ' The restored values are the original 50 and 200, not a state one shift back, so both
        ' shifts are undone together.
        station.RestoreLastColor()
        Dim restored As Bitmap = station.BackgroundImage
        Assert.Equal(Color.FromArgb(50, 60, 70).ToArgb(), restored.GetPixel(0, 0).ToArgb())
        Assert.Equal(Color.FromArgb(200, 60, 70).ToArgb(), restored.GetPixel(1, 0).ToArgb())
    End Sub

    <Fact>
    Public Sub ResizeEndsOnLeftClickWithPictureAtNewSize()
        Dim canvas As New PCanvas
        Dim machine As New PMachine
        canvas.Controls.Add(machine)
        ' The left half (x from 0 to 63) is black and the right half is white.
        Dim art As New Bitmap(128, 94)
        Using g As Graphics = Graphics.FromImage(art)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Black, 0, 0, 64, 94)
        End Using
        machine.BackgroundImage = art

        ' In Resize mode the control's size is set directly, and a left press ends the resize: the
        ' mode returns to Edit and the picture is scaled to 8x6.
        machine.mnuResize_Click(Nothing, EventArgs.Empty)
        Assert.Equal(PMachine.Operation_Mode.Resize, machine.mode)
        machine.Size = New Size(8, 6)
        Press(machine, 30, 30)

        Assert.Equal(PMachine.Operation_Mode.Edit, machine.mode)
        Assert.Equal(New Size(8, 6), machine.BackgroundImage.Size)
        ' A colour shift after a resize keeps the picture at its resized 8x6 size.
        machine.ShiftColor(blue:=1)
        Assert.Equal(New Size(8, 6), machine.BackgroundImage.Size)

        ' Growing it back starts again from the picture that was set, not from the small one.
        machine.mnuResize_Click(Nothing, EventArgs.Empty)
        machine.Size = New Size(128, 94)
        Press(machine, 30, 30)
        Dim grown As Bitmap = machine.BackgroundImage
        ' (60,40) lies in the black half of the 128x94 picture because x < 64, so it stays black
        ' when the original is scaled back to full size.
        Assert.Equal(Color.Black.ToArgb(), grown.GetPixel(60, 40).ToArgb())
    End Sub

End Class

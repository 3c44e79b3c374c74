Imports System.IO
Imports Chronos.CPM.Controls

Public Class CanvasTests

    <Fact>
    Public Sub DropCopiesToolboxItemAndMovesPlacedOne()
        Dim canvas As New PCanvas
        Dim toolboxItem As New PMachine
        ' The grab offset inside the dragged control. The drop puts the control's top-left corner
        ' at the drop point minus this offset, so (500,300) - (10,4) = (490,296) in screen
        ' coordinates.
        toolboxItem.m_LeftMouseDownPos = New Point(10, 4)

        ' A Copy drop of a control that is not yet on the canvas places a new instance and leaves
        ' the toolbox item where it was.
        Drop(canvas, toolboxItem, DragDropEffects.Copy, 500, 300)

        Assert.Equal(1, canvas.Machines.Count)
        Dim placed As PMachine = canvas.Machines(0)
        Assert.NotSame(toolboxItem, placed)
        Assert.Same(canvas, placed.Parent)
        Assert.Equal(canvas.PointToClient(New Point(490, 296)), placed.Location)

        placed.m_LeftMouseDownPos = New Point(2, 3)
        ' A Move drop of a control already on the canvas relocates it without adding another: the
        ' count stays at 1 and the location is (300-2, 200-3) = (298,197).
        Drop(canvas, placed, DragDropEffects.Move, 300, 200)

        Assert.Equal(1, canvas.Controls.Count)
        Assert.Equal(canvas.PointToClient(New Point(298, 197)), placed.Location)
    End Sub

    <Fact>
    Public Sub TypedCollectionsFollowCanvasControls()
        Dim canvas As New PCanvas
        Dim machine As New PMachine
        Dim line As New PLine
        canvas.Controls.Add(machine)
        canvas.Controls.Add(line)
        Assert.Same(machine, canvas.Machines(0))
        Assert.Same(line, canvas.Lines(0))

        ' Removing a machine through its Delete menu handler also takes it out of the canvas's
        ' Machines list.
        machine.mnuDelete_Click(Nothing, EventArgs.Empty)
        Assert.Equal(0, canvas.Machines.Count)
        Assert.False(canvas.Controls.Contains(machine))

        ' Clearing Lines goes through LineCollection.OnClear, which removes every line parented by
        ' the canvas, so the canvas ends up empty and the line has no parent.
        canvas.Lines.Clear()
        Assert.Equal(0, canvas.Controls.Count)
        Assert.Null(line.Parent)
    End Sub

    <Fact>
    Public Sub SaveAndLoadKeepsEveryControl()
        Dim canvas As New PCanvas
        Dim machine As New PMachine, station As New PWorkstation, text As New PTextBox
        Dim line As New PLine, picture As New PPictureBox
        Dim i As Integer = 0
        ' Item i gets the name "item" & i and the location (10+40i, 20+30i). For example, the line
        ' at index 3 sits at (130,110).
        For Each c As Control In New Control() {machine, station, text, line, picture}
            c.Name = "item" & i
            c.Location = New Point(10 + 40 * i, 20 + 30 * i)
            canvas.Controls.Add(c)
            i += 1
        Next
        machine.SetStringProperty("kind", "lathe")
        station.SetStringProperty("kind", "bench")
        text.SetStringProperty("kind", "label")
        picture.SetStringProperty("kind", "photo")
        text.Text = "Rack 7"
        ' After this the arrow points left, and the test checks that the loaded line still has
        ' ArrowPointToRight set to False.
        line.mnuChangeArrowToLeft(Nothing, EventArgs.Empty)

        Dim saved As MemoryStream = canvas.Serialize()
        ' The stream is rewound so Deserialize starts at the first byte, whatever position
        ' Serialize left.
        saved.Seek(0, SeekOrigin.Begin)
        Dim loaded As PCanvas = New PCanvas().Deserialize(saved)

        Assert.Equal(5, loaded.Controls.Count)
        Assert.Equal("lathe", loaded.Machines(0).GetStringProperty("kind"))
        Assert.Equal("bench", loaded.Workstations(0).GetStringProperty("kind"))
        Assert.Equal("label", loaded.TextBoxes(0).GetStringProperty("kind"))
        Assert.Equal("photo", loaded.PictureBoxes(0).GetStringProperty("kind"))
        Assert.Equal("Rack 7", loaded.TextBoxes(0).Text)
        Assert.False(loaded.Lines(0).ArrowPointToRight)
        ' The order matches the creation loop, so copies(i) pairs with the name "item" & i and
        ' with its original location.
        Dim copies As Control() = {loaded.Machines(0), loaded.Workstations(0), loaded.TextBoxes(0), loaded.Lines(0), loaded.PictureBoxes(0)}
        For i = 0 To 4
            Assert.Equal("item" & i, copies(i).Name)
            Assert.Equal(New Point(10 + 40 * i, 20 + 30 * i), copies(i).Location)
        Next
    End Sub

End Class

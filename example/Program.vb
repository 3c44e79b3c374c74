Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Chronos.CPM.Controls

''' <summary>
''' The host's part: a toolbox of the five controls, a canvas to drag copies onto, and a File menu
''' that saves and opens the canvas's layout.
''' </summary>
Module Program

    Public Sub Main()
        Application.Run(New MainForm)
    End Sub

End Module

Public Class MainForm
    Inherits Form

    Private WithEvents canvas As New PCanvas

    Public Sub New()
        Text = "Chronos CPM Controls example"
        Size = New Size(900, 600)

        Dim toolbox As New FlowLayoutPanel
        toolbox.Dock = DockStyle.Left
        toolbox.FlowDirection = FlowDirection.TopDown
        toolbox.Width = 150
        toolbox.Controls.AddRange(New Control() {New PMachine, New PWorkstation, New PTextBox, New PLine, New PPictureBox})

        canvas.Dock = DockStyle.Fill
        canvas.BackColor = Color.White
        ' The canvas is added before the toolbox because Windows Forms docks controls in reverse
        ' order of addition: the toolbox takes its 150-pixel strip on the left first, and the
        ' canvas fills only what is left.
        Controls.Add(canvas)
        Controls.Add(toolbox)

        Dim mnuFile As New MenuItem("&File")
        mnuFile.MenuItems.Add("&Open...", AddressOf mnuOpen_Click)
        mnuFile.MenuItems.Add("&Save...", AddressOf mnuSave_Click)
        Menu = New MainMenu(New MenuItem() {mnuFile})
    End Sub

    Private Sub mnuOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New OpenFileDialog
        If dlg.ShowDialog() = DialogResult.OK Then
            ' The canvas is emptied first, so an opened layout replaces the current one instead of
            ' being added to it.
            canvas.Controls.Clear()
            ' A stream built from a byte array starts at position 0, so Deserialize reads from the
            ' first byte without a Seek.
            canvas.Deserialize(New MemoryStream(File.ReadAllBytes(dlg.FileName)))
        End If
    End Sub

    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New SaveFileDialog
        If dlg.ShowDialog() = DialogResult.OK Then
            ' ToArray copies the whole buffer whatever the stream's position, so Serialize's
            ' stream needs no rewind here.
            File.WriteAllBytes(dlg.FileName, canvas.Serialize().ToArray())
        End If
    End Sub

    ' A text box's or picture box's Delete only raises ControlDeleted: the host takes it off.
    Private Sub canvas_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs) Handles canvas.ControlAdded
        ' This runs for every control added to the canvas, including those recreated by Open, so
        ' loaded text boxes and picture boxes can also be deleted. Other kinds are not wired here;
        ' the canvas tests show that a machine's Delete takes it off the canvas by itself.
        If TypeOf e.Control Is PTextBox Then
            AddHandler CType(e.Control, PTextBox).ControlDeleted, AddressOf RemoveFromCanvas
        ElseIf TypeOf e.Control Is PPictureBox Then
            AddHandler CType(e.Control, PPictureBox).ControlDeleted, AddressOf RemoveFromCanvas
        End If
    End Sub

    Private Sub RemoveFromCanvas(ByVal sender As Object, ByVal e As EventArgs)
        canvas.Controls.Remove(CType(sender, Control))
    End Sub

End Class

' A WinForms user control that serves as a surface for five kinds of child controls: workstations,
' machines, text boxes, lines and picture boxes. Children arrive either by drag and drop or
' through Deserialize. Each child added to or removed from Controls is mirrored into a typed
' collection, so the collection properties follow Controls. The current child is held in Selected,
' and setting it repaints the canvas and draws a highlight frame with CreateGraphics; the next
' Refresh erases that frame. Serialize writes an ASCII XML header listing each child's type and
' byte length, followed by the children's own bytes in the same order, and Deserialize splits
' these apart to rebuild the children.
Option Explicit On 
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class PCanvas
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The values match the child types that SelectedType reports, and the first member,
    ''' PWorkstation, is also the enum's default value of zero.
    ''' </summary>
    Public Enum SelectedTypeEnum
        PWorkstation
        PMachine
        PTextBox
        PLine
        PPictureBox
    End Enum

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private m_selectedFrame As New Label()
    ''' <summary>
    ''' The current selection, read and written through Selected; it is stored as a UserControl, so
    ''' the setter casts whatever control it is given.
    ''' </summary>
    Private m_SelectedChild As System.Windows.Forms.UserControl
    ''' <summary>
    ''' Typed mirrors of the child controls, filled by PCanvas_ControlAdded and emptied by
    ''' PCanvas_ControlRemoved rather than by the drop or load code.
    ''' </summary>
    Private m_Machines As New MachineCollection
    Private m_Workstations As New WorkStationCollection
    Private m_TextBoxes As New TextBoxCollection
    Private m_Lines As New LineCollection
    Private m_pictureboxes As New PictureBoxCollection


#Region " Drag and Drop Ops. "
    ''' <summary>
    ''' Accepts a drag only when one of the five child types is on offer and the source allows
    ''' exactly Move or exactly Copy; a source allowing both combined matches neither test, so
    ''' Effect stays None.
    ''' </summary>
    Private Sub PCanvas_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(GetType(PWorkstation)) Or e.Data.GetDataPresent(GetType(PMachine)) Or e.Data.GetDataPresent(GetType(PTextBox)) Or e.Data.GetDataPresent(GetType(PLine)) Or e.Data.GetDataPresent(GetType(PPictureBox)) Then
            If e.AllowedEffect = DragDropEffects.Move Then
                e.Effect = DragDropEffects.Move
            ElseIf e.AllowedEffect = DragDropEffects.Copy Then
                e.Effect = DragDropEffects.Copy
            End If
        End If
    End Sub

    Private Sub PCanvas_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim dragged As Object = Nothing
        ' The first type found wins, tested in the order machine, workstation, text box, line,
        ' picture box.
        If e.Data.GetDataPresent(GetType(PMachine)) Then
            dragged = CType(e.Data.GetData(GetType(PMachine)), PMachine)
        ElseIf e.Data.GetDataPresent(GetType(PWorkstation)) Then
            dragged = CType(e.Data.GetData(GetType(PWorkstation)), PWorkstation)
        ElseIf e.Data.GetDataPresent(GetType(PTextBox)) Then
            dragged = CType(e.Data.GetData(GetType(PTextBox)), PTextBox)
        ElseIf e.Data.GetDataPresent(GetType(PLine)) Then
            dragged = CType(e.Data.GetData(GetType(PLine)), PLine)
        ElseIf e.Data.GetDataPresent(GetType(PPictureBox)) Then
            dragged = CType(e.Data.GetData(GetType(PPictureBox)), PPictureBox)
        End If

        ' The branch is chosen from e.AllowedEffect, so the source's allowed effect alone decides
        ' between copy and move.
        If e.AllowedEffect = DragDropEffects.Copy Then
            ' copy and getLeftMouseDownPos are called late bound on the dragged object; adding the
            ' copy to Controls raises PCanvas_ControlAdded, which files it in the matching typed
            ' collection.
            Dim c As Object = dragged.copy
            Me.Controls.Add(c)
            ' Deserialize wires the same three handlers, so dropped copies and loaded children
            ' behave alike.
            AddHandler CType(c, UserControl).Enter, _
                             New System.EventHandler(AddressOf Me.ChildControl_Enter)
            AddHandler CType(c, UserControl).Disposed, _
                             New System.EventHandler(AddressOf Me.ChildControl_Disposed)
            AddHandler CType(c, UserControl).Resize, New System.EventHandler _
                                          (AddressOf Me.ChildControl_Resize)
            ' e.X and e.Y are screen coordinates, and subtracting the grab offset keeps the
            ' grabbed point under the pointer: dropped at screen (500,300) after grabbing at
            ' (20,10), the corner goes to screen (480,290) before conversion to canvas
            ' coordinates.
            c.location = Me.PointToClient(New Point(e.X - dragged.getLeftMouseDownPos.x, e.Y - dragged.getLeftMouseDownPos.y))
            Me.Selected = CType(c, Control)
        ElseIf e.AllowedEffect = DragDropEffects.Move Then
            ' A move only relocates the existing control; it is not added again or rewired.
            dragged.location = Me.PointToClient(New Point(e.X - dragged.getLeftMouseDownPos.x, e.Y - dragged.getLeftMouseDownPos.y))
            Me.Selected = CType(dragged, Control)
        End If

        ' The Selected setter has already drawn a sea-green frame; this Refresh wipes it and draws
        ' the drop frame in red instead, which any later repaint erases in turn.
        Dim G As Graphics = Me.CreateGraphics
        If Not Selected Is Nothing Then
            Me.Refresh()
            G.DrawRectangle(Pens.Red, Selected.Left - 5, Selected.Top - 5, Selected.Width + 10, Selected.Height + 10)
            If Selected.GetType Is GetType(PTextBox) Then
                G.FillRectangle(Brushes.Red, Selected.Left - 5, Selected.Top - 5, Selected.Width + 10, Selected.Height + 10)
            End If
        End If
        G.Dispose()

    End Sub
#End Region

#Region "Workstation Selection (for copy) Ops."


    ''' <summary>
    ''' Highlights are drawn straight to the screen and never stored, so a repaint is enough to
    ''' clear them.
    ''' </summary>
    Public Sub ClearRectangleForSelectedRack()
        Refresh()
    End Sub
    ''' <summary>
    ''' Marks every text box whose trimmed text equals the name exactly, case included, with a
    ''' filled red frame 5 pixels beyond its edges. It does not refresh first, so earlier marks stay
    ''' until ClearRectangleForSelectedRack or another repaint.
    ''' </summary>
    Public Sub DrawRectangleForSelectedRack(ByVal RackingName As String)
        For Each tb As PTextBox In TextBoxes
            If tb.Text.Trim.Equals(RackingName) Then
                Dim g As Graphics = Me.CreateGraphics
                With tb
                    g.DrawRectangle(Pens.Red, .Left - 5, .Top - 5, .Width + 10, .Height + 10)
                    g.FillRectangle(Brushes.Red, .Left - 5, .Top - 5, .Width + 10, .Height + 10)
                End With
                g.Dispose()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Wired to each child's Enter event, so a child that receives focus becomes Selected and gets
    ''' its frame drawn.
    ''' </summary>
    Public Sub ChildControl_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Selected = CType(sender, Control)

    End Sub

    ''' <summary>
    ''' Repaints so that a frame drawn around a disposed child disappears.
    ''' </summary>
    Public Sub ChildControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
        Refresh()
    End Sub


    ''' <summary>
    ''' Redraws the frame around Selected, which may not be the control that resized; the Refresh
    ''' first erases the frame at its old size.
    ''' </summary>
    Public Sub ChildControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim g As Graphics
        g = Me.CreateGraphics
        If Not Selected Is Nothing Then
            Me.Refresh()
            g.DrawRectangle(Pens.SeaGreen, Selected.Left - 5, Selected.Top - 5, Selected.Width + 10, Selected.Height + 10)
            If Selected.GetType Is GetType(PTextBox) Then
                g.FillRectangle(Brushes.Red, Selected.Left - 5, Selected.Top - 5, Selected.Width + 10, Selected.Height + 10)
            End If
        End If
        g.Dispose()
    End Sub
#End Region

#Region "Serialization Ops."
    ''' <summary>
    ''' The header is "&lt;chronos&gt;&lt;CPM&gt;&lt;PCanvasHeader&gt;", then one element per child,
    ''' named by its full type name and holding the byte count of its data, then the closing tags.
    ''' The children's data follows back to back in Controls order, so a line that writes 120 bytes
    ''' adds an element with text 120 and 120 data bytes.
    ''' </summary>
    Public Function Serialize() As MemoryStream
        Dim header As New MemoryStream
        Dim body As New MemoryStream
        Dim result As New MemoryStream
        Dim str As String
        Dim encoder As New ASCIIEncoding
        str = "<chronos><CPM><PCanvasHeader>"
        ' ASCII gives one byte per character, so str.Length is also the number of bytes written.
        header.Write(encoder.GetBytes(str), 0, str.Length)


        Dim c As Object
        Dim tmp As MemoryStream, strTmp As String
        For Each c In Me.Controls
            tmp = New MemoryStream
            ' Any other controls on the canvas are left out of both the header and the data.
            If TypeOf c Is PMachine Or TypeOf c Is PWorkstation Or TypeOf c Is PTextBox Or TypeOf c Is PLine Or TypeOf c Is PPictureBox Then
                ' Each child writes into its own fresh stream, so its exact length is known before
                ' its header entry is written.
                c.serialize(tmp)
                body.Write(tmp.ToArray(), 0, CInt(tmp.Length))
                str = "<" & c.GetType.ToString & ">"
                header.Write(encoder.GetBytes(str), 0, str.Length)
                header.Write(encoder.GetBytes(tmp.Length.ToString()), 0, tmp.Length.ToString.Length)
                strTmp = "</" & c.GetType.ToString & ">"
                header.Write(encoder.GetBytes(strTmp), 0, strTmp.Length)
            End If
        Next

        strTmp = "</PCanvasHeader></CPM></chronos>"
        header.Write(encoder.GetBytes(strTmp), 0, strTmp.Length)

        ' The header goes first so Deserialize can find where it ends and treat everything after
        ' it as data.
        result.Write(header.ToArray(), 0, CInt(header.Length))

        result.Write(body.ToArray(), 0, CInt(body.Length))

        Return result
    End Function

    ''' <summary>
    ''' Adds the stored children to this canvas alongside any children already there, then returns
    ''' the same canvas. Reading starts at the stream's current position.
    ''' </summary>
    Public Function Deserialize(ByRef input As MemoryStream) As PCanvas
        Dim str As String, encoder As New ASCIIEncoding, body As New MemoryStream, strTmp As String
        Dim byteTmp(CInt(input.Length)) As Byte, headerEnd As Integer, o As Object, memTmp As MemoryStream
        input.Read(byteTmp, 0, CInt(input.Length))
        ' The whole input, data included, is decoded as ASCII only to locate the header.
        str = encoder.GetString(byteTmp)

        strTmp = "</PCanvasHeader></CPM></chronos>"

        ' The first occurrence is always the header's own closing tags, because the header
        ' precedes the data.
        headerEnd = str.IndexOf(strTmp)

        str = str.Substring(0, headerEnd + strTmp.Length)

        ' Everything after the closing tags is the data block that the header lengths index into.
        body.Write(byteTmp, headerEnd + strTmp.Length, byteTmp.Length - (headerEnd + strTmp.Length))

        Dim doc As New XmlDocument
        ' Without a resolver, LoadXml does not fetch any external resources the text refers to.
        doc.XmlResolver = Nothing
        doc.LoadXml(str)

        Dim tmpNode As XmlNode
        Dim headerNode As XmlNode = doc.SelectSingleNode("chronos/CPM/PCanvasHeader")
        Dim offset As Integer = 0

        ' Each header element's text is the byte length of one control's data. offset runs on
        ' through the data, so the elements must stay in the same order as the data.
        For Each tmpNode In headerNode
            memTmp = New MemoryStream
            ' Copies exactly this child's slice, starting at offset and running for the number of
            ' bytes in the element's text.
            memTmp.Write(body.ToArray, offset, CInt(tmpNode.InnerXml))
            offset = offset + CInt(tmpNode.InnerXml)
            o = Nothing
            ' The type is chosen by searching the element's markup for each full type name in this
            ' fixed order.
            If tmpNode.OuterXml.IndexOf(GetType(PWorkstation).FullName) <> -1 Then
                o = New PWorkstation
                ' Writing left the position at the end, so the stream is rewound before the child
                ' reads its data.
                memTmp.Seek(0, SeekOrigin.Begin)
                o.deserialize(memTmp)
            ElseIf tmpNode.OuterXml.IndexOf(GetType(PMachine).FullName) <> -1 Then
                o = New PMachine
                memTmp.Seek(0, SeekOrigin.Begin)
                o.deserialize(memTmp)
            ElseIf tmpNode.OuterXml.IndexOf(GetType(PTextBox).FullName) <> -1 Then
                o = New PTextBox
                memTmp.Seek(0, SeekOrigin.Begin)
                o.deserialize(memTmp)
            ElseIf tmpNode.OuterXml.IndexOf(GetType(PLine).FullName) <> -1 Then
                o = New PLine
                memTmp.Seek(0, SeekOrigin.Begin)
                o.deserialize(memTmp)
            ElseIf tmpNode.OuterXml.IndexOf(GetType(PPictureBox).FullName) <> -1 Then
                o = New PPictureBox
                memTmp.Seek(0, SeekOrigin.Begin)
                o.deserialize(memTmp)
            End If
            ' Adding the child raises PCanvas_ControlAdded, which files it in its typed
            ' collection.
            Me.Controls.Add(o)
            AddHandler CType(o, UserControl).Enter, _
                           New System.EventHandler(AddressOf Me.ChildControl_Enter)
            AddHandler CType(o, UserControl).Disposed, _
                           New System.EventHandler(AddressOf Me.ChildControl_Disposed)
            AddHandler CType(o, UserControl).Resize, New System.EventHandler _
                                        (AddressOf Me.ChildControl_Resize)
        Next
        Return Me
    End Function


#End Region

    ''' <summary>
    ''' Setting it refreshes the canvas, brings the child to the front and draws a sea-green frame 5
    ''' pixels outside it, filled red for text boxes. A child at (100,50) sized 80x30 gets a frame
    ''' at (95,45) sized 90x40. Setting Nothing stores the value but neither refreshes nor draws.
    ''' </summary>
    Public Property Selected() As System.Windows.Forms.Control
        Get
            Return m_SelectedChild
        End Get
        Set(ByVal s As System.Windows.Forms.Control)
            m_SelectedChild = CType(s, UserControl)
            With Me.CreateGraphics
                If Not m_SelectedChild Is Nothing Then
                    Me.Refresh()
                    ' BringToFront changes the child's position in Controls, which also changes
                    ' the order in which Serialize writes the children.
                    m_SelectedChild.BringToFront() : .DrawRectangle _
                    (Pens.SeaGreen, Selected.Left - 5, _
                     Selected.Top - 5, Selected.Width + 10, _
                     Selected.Height + 10)
                    If s.GetType Is GetType(PTextBox) Then
                        .FillRectangle(Brushes.Red, Selected.Left - 5, Selected.Top - 5, Selected.Width + 10, Selected.Height + 10)
                    End If
                End If
                .Dispose()
            End With


        End Set
    End Property


    ''' <summary>
    ''' When Selected is Nothing or of no listed type, the getter falls through and returns the
    ''' default value, PWorkstation.
    ''' </summary>
    Public ReadOnly Property SelectedType() As SelectedTypeEnum
        Get
            If TypeOf (Selected) Is PWorkstation Then
                Return SelectedTypeEnum.PWorkstation
            ElseIf TypeOf (Selected) Is PMachine Then
                Return SelectedTypeEnum.PMachine
            ElseIf TypeOf (Selected) Is PTextBox Then
                Return SelectedTypeEnum.PTextBox
            ElseIf TypeOf (Selected) Is PLine Then
                Return SelectedTypeEnum.PLine
            ElseIf TypeOf (Selected) Is PPictureBox Then
                Return SelectedTypeEnum.PPictureBox
            End If
        End Get
    End Property

    ''' <summary>
    ''' Replacing a collection swaps the object that ControlAdded and ControlRemoved update from
    ''' then on; children already on the canvas are not copied into it.
    ''' </summary>
    Public Property Machines() As MachineCollection
        Get
            Return m_Machines
        End Get
        Set(ByVal Value As MachineCollection)
            m_Machines = Value
        End Set
    End Property

    Public Property Workstations() As WorkStationCollection
        Get
            Return m_Workstations
        End Get
        Set(ByVal Value As WorkStationCollection)
            m_Workstations = Value
        End Set
    End Property

    Public Property TextBoxes() As TextBoxCollection
        Get
            Return m_TextBoxes
        End Get
        Set(ByVal Value As TextBoxCollection)
            m_TextBoxes = Value
        End Set
    End Property


    Public Property Lines() As LineCollection
        Get
            Return m_Lines
        End Get
        Set(ByVal Value As LineCollection)
            m_Lines = Value
        End Set
    End Property

    Public Property PictureBoxes() As PictureBoxCollection
        Get
            Return m_pictureboxes
        End Get
        Set(ByVal value As PictureBoxCollection)
            m_pictureboxes = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the typed collections in step with Controls, so each child is listed under the one
    ''' collection for its type.
    ''' </summary>
    Private Sub PCanvas_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        If TypeOf (e.Control) Is PWorkstation Then
            Workstations.Add(CType(e.Control, PWorkstation))
        ElseIf TypeOf (e.Control) Is PMachine Then
            Machines.Add(CType(e.Control, PMachine))
        ElseIf TypeOf (e.Control) Is PTextBox Then
            TextBoxes.Add(CType(e.Control, PTextBox))
        ElseIf TypeOf (e.Control) Is PLine Then
            Lines.Add(CType(e.Control, PLine))
        ElseIf TypeOf (e.Control) Is PPictureBox Then
            PictureBoxes.Add(CType(e.Control, PPictureBox))
        End If
    End Sub

    ''' <summary>
    ''' The counterpart of PCanvas_ControlAdded: a child taken out of Controls is also taken off its
    ''' typed collection.
    ''' </summary>
    Private Sub PCanvas_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlRemoved
        If TypeOf (e.Control) Is PWorkstation Then
            Workstations.Remove(CType(e.Control, PWorkstation))
        ElseIf TypeOf (e.Control) Is PMachine Then
            Machines.Remove(CType(e.Control, PMachine))
        ElseIf TypeOf (e.Control) Is PTextBox Then
            TextBoxes.Remove(CType(e.Control, PTextBox))
        ElseIf TypeOf (e.Control) Is PLine Then
            Lines.Remove(CType(e.Control, PLine))
        ElseIf TypeOf (e.Control) Is PPictureBox Then
            PictureBoxes.Remove(CType(e.Control, PPictureBox))
        End If
    End Sub

End Class

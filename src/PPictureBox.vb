''' <summary>
''' Shows an image in an inner PictureBox1 inset 5 pixels from each edge, and acts on a canvas the
''' way PMachine does. The mode sets the cursor and rebuilds the context menu. A left press starts a
''' move drag or a copy drag. Resize mode ends at the next left click, which pops the saved mode.
''' Here resizing follows MouseMove rather than a timer, and Delete only raises events for the host
''' to handle. Serialize and Deserialize keep the geometry, the inner box's look and the string
''' properties, but not the image.
''' </summary>
Public Class PPictureBox

    ''' <summary>
    ''' Raised by the Delete menu item. The control does not remove itself, so the handler must take
    ''' it off its container.
    ''' </summary>
    Public Event ControlDeleted(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised after a delete and on every resize, including the resizes that Deserialize causes.
    ''' </summary>
    Public Event ChangesMakeOnControl(ByVal sender As Object, ByVal e As System.EventArgs)
    'Code has been modified to allow for the replacement of the default
    'contextmenu. It still remains serializable.
    Private m_UserContextMenu As New Windows.Forms.ContextMenu
    Private m_mode As Operation_Mode

    ''' <summary>
    ''' Holds the mode in force before Resize; PPictureBox_MouseDown or PictureBox1_MouseDown pops
    ''' it.
    ''' </summary>
    Private m_prevModes As New Stack
    ''' <summary>
    ''' Client coordinates of the last left press outside Resize mode.
    ''' </summary>
    Public m_LeftMouseDownPos As New Point
    Private m_properties As New System.Collections.Specialized.NameValueCollection

    Private Property UserContextMenu() As Windows.Forms.ContextMenu
        Get
            Return m_UserContextMenu
        End Get
        Set(ByVal Value As Windows.Forms.ContextMenu)
            m_UserContextMenu = Value
        End Set
    End Property

    Public Sub AppendContextMenu(ByVal mnuItem As Windows.Forms.MenuItem)
        UserContextMenu.MenuItems.Add(mnuItem)
        AddContextMenu()
    End Sub
    ''' <summary>
    ''' Assigns only when the new image differs by Equals, so passing the current image again does
    ''' nothing; Nothing clears the box.
    ''' </summary>
    Public Sub SetPicture(ByVal Img As Image)
        If Img Is Nothing Then
            PictureBox1.Image = Nothing
        ElseIf PictureBox1.Image IsNot Nothing Then
            If Not PictureBox1.Image.Equals(Img) Then
                PictureBox1.Image = Img
            End If
        Else
            PictureBox1.Image = Img
        End If
    End Sub
    Public Sub ClearPicture()
        PictureBox1.Image = Nothing
    End Sub
    Public Sub StrecthPicture(ByVal SizeMode As System.Windows.Forms.PictureBoxSizeMode)
        PictureBox1.SizeMode = SizeMode
    End Sub
    Public Function GetCurrentPicture() As Image
        If PictureBox1.Image IsNot Nothing Then
            Return PictureBox1.Image
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Disposes and rebuilds the menu. The Edit items come first, then clones of the user items,
    ''' behind a separator only if edit items exist.
    ''' </summary>
    Private Sub AddContextMenu()
        If ContextMenu IsNot Nothing Then
            ContextMenu.Dispose()
            ContextMenu = Nothing
        End If

        ContextMenu = New Windows.Forms.ContextMenu
        If m_mode = Operation_Mode.Edit Then
            Dim DeleteMnu As Windows.Forms.MenuItem = ContextMenu.MenuItems.Add("Delete")
            ContextMenu.MenuItems.Add("-")
            Dim BringToFrontMnu As Windows.Forms.MenuItem = ContextMenu.MenuItems.Add("Bring To Front")
            Dim SendToBackMnu As Windows.Forms.MenuItem = ContextMenu.MenuItems.Add("Send To Back")
            ContextMenu.MenuItems.Add("-")
            Dim ResizeMnu As Windows.Forms.MenuItem = ContextMenu.MenuItems.Add("Resize")
            AddHandler DeleteMnu.Click, AddressOf mnuDelete_Click
            AddHandler BringToFrontMnu.Click, AddressOf mnuBringToFront_Click
            AddHandler SendToBackMnu.Click, AddressOf mnuSendToBack_Click
            AddHandler ResizeMnu.Click, AddressOf mnuResize_Click
        End If

        If (m_UserContextMenu IsNot Nothing) And m_UserContextMenu.MenuItems.Count > 0 Then
            If ContextMenu.MenuItems.Count > 0 Then
                ContextMenu.MenuItems.Add("-")
            End If
            For Each currMnuItem As Windows.Forms.MenuItem In m_UserContextMenu.MenuItems
                ContextMenu.MenuItems.Add(currMnuItem.CloneMenu)
            Next
        End If
    End Sub


    ''' <summary>
    ''' ControlDeleted is raised before ChangesMakeOnControl, so handlers of the second event can
    ''' rely on the delete having been reported.
    ''' </summary>
    Public Sub mnuDelete_Click(ByVal Sender As Object, ByVal e As EventArgs)
        RaiseEvent ControlDeleted(Me, e)
        RaiseEvent ChangesMakeOnControl(Me, e)
    End Sub

    Public Sub mnuBringToFront_Click(ByVal SEnder As Object, ByVal e As EventArgs)
        BringToFront()
    End Sub

    Public Sub mnuSendToBack_Click(ByVal sender As Object, ByVal e As EventArgs)
        SendToBack()
    End Sub

    ''' <summary>
    ''' Unlike PMachine, no timer starts here; PPictureBox_MouseMove resizes the control until the
    ''' next left click.
    ''' </summary>
    Public Sub mnuResize_Click(ByVal sender As Object, ByVal e As EventArgs)
        m_prevModes.Push(mode)
        mode = Operation_Mode.Resize
    End Sub

    ''' <summary>
    ''' Both branches disable PictureBox1, so it stays disabled in every mode. Normal mode disposes
    ''' the menu and leaves none; Edit and Resize rebuild it.
    ''' </summary>
    Public Property mode() As Operation_Mode
        Get
            Return m_mode
        End Get
        Set(ByVal Value As Operation_Mode)
            m_mode = Value
            If m_mode = Operation_Mode.Resize Then
                Cursor = Cursors.SizeNWSE
            Else
                Cursor = Cursors.Default
            End If
            If m_mode <> Operation_Mode.Edit Then
                PictureBox1.Enabled = False
            Else
                PictureBox1.Enabled = False
            End If
            If m_mode = Operation_Mode.Normal Then
                If ContextMenu IsNot Nothing Then
                    ContextMenu.Dispose()
                End If
                ContextMenu = Nothing
            Else
                AddContextMenu()
            End If
        End Set
    End Property

    Public Function SetStringProperty(ByVal name As String, ByVal value As Object) As Object
        m_properties.Set(name, CStr(value))

    End Function
    ''' <summary>
    ''' An empty collection returns String.Empty, while a missing key in a non-empty collection
    ''' returns Nothing.
    ''' </summary>
    Public Function GetStringProperty(ByVal name As String) As String
        If m_properties.Count > 0 Then
            Return m_properties(name)
        Else
            Return String.Empty
        End If
    End Function

    Public Function getLeftMouseDownPos() As Point
        Return m_LeftMouseDownPos
    End Function
    ''' <summary>
    ''' Copies only the outer size and the inner box's size, font, colors and border; the image,
    ''' name, location and string properties are left at their defaults.
    ''' </summary>
    Public Function Copy() As PPictureBox
        Dim newCopy As New PPictureBox
        newCopy.Size = Size
        newCopy.PictureBox1.Size = PictureBox1.Size
        newCopy.PictureBox1.Font = PictureBox1.Font
        newCopy.PictureBox1.BackColor = PictureBox1.BackColor
        newCopy.PictureBox1.ForeColor = PictureBox1.ForeColor
        newCopy.PictureBox1.BorderStyle = PictureBox1.BorderStyle

        Return newCopy
    End Function
    ''' <summary>
    ''' The image is not written, so after Deserialize it must be supplied again, for example
    ''' through SetPicture.
    ''' </summary>
    Public Function Serialize(ByVal output As System.IO.Stream) As System.IO.Stream
        Dim s As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim persistMe As New CDataToPersist

        ' the only data that needs to be persisted is the location, size, font, backcolor,
        ' buttontext, and name
        persistMe.Name = Name
        persistMe.Width = Width
        persistMe.Height = Height
        persistMe.Left = Left
        persistMe.Top = Top
        persistMe.BackColor = PictureBox1.BackColor
        persistMe.ForeColor = PictureBox1.ForeColor
        persistMe.BorderStyle = PictureBox1.BorderStyle
        persistMe.Font = PictureBox1.Font
        persistMe.Text = PictureBox1.Text
        persistMe.StringProperties = m_properties

        s.Serialize(output, persistMe)

        Return output
    End Function

    Public Function Deserialize(ByVal input As System.IO.Stream) As PPictureBox
        Dim s As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim persistMe As CDataToPersist

        ' Setting Width and Height fires PPictureBox_Resize, which lays out the inner box again
        ' and raises ChangesMakeOnControl before the remaining fields are restored.
        persistMe = s.Deserialize(input)
        Name = persistMe.Name
        Width = persistMe.Width
        Height = persistMe.Height
        Left = persistMe.Left
        Top = persistMe.Top
        PictureBox1.BackColor = persistMe.BackColor
        PictureBox1.ForeColor = persistMe.ForeColor
        PictureBox1.BorderStyle = persistMe.BorderStyle
        PictureBox1.Font = persistMe.Font
        PictureBox1.Text = persistMe.Text
        m_properties = persistMe.StringProperties
        Return Me
    End Function

    Private Sub PPictureBox_MouseDown(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' A left click in Resize mode only ends the resize; it does not start a drag.
        If (e.Button = Windows.Forms.MouseButtons.Left) And (mode = Operation_Mode.Resize) Then
            mode = m_prevModes.Pop()
            Refresh()
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            m_LeftMouseDownPos.X = e.X
            m_LeftMouseDownPos.Y = e.Y
            If TypeOf Parent Is PCanvas Then
                'can be dragged
                If mode <> Operation_Mode.Normal Then
                    DoDragDrop(Me, Windows.Forms.DragDropEffects.Move)
                End If
            Else
                'can be dragged from
                DoDragDrop(Me, Windows.Forms.DragDropEffects.Copy)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Public BinaryFormatter snapshot; changing its fields stops older streams from loading.
    ''' </summary>
    <Serializable()> Public Class CDataToPersist
        Public Name As String
        Public Width As Int32
        Public Height As Int32
        Public Left As Int32
        Public Top As Int32
        Public BackColor As System.Drawing.Color
        Public ForeColor As System.Drawing.Color
        Public BorderStyle As Windows.Forms.BorderStyle
        Public Font As System.Drawing.Font
        Public Text As String
        Public StringProperties As System.Collections.Specialized.NameValueCollection
    End Class

    Public Enum Operation_Mode As Integer
        Normal
        Edit
        Resize
    End Enum

    ''' <summary>
    ''' Keeps a 5-pixel frame on each side: a 100x80 control gets a 90x70 inner box at (5,5).
    ''' </summary>
    Private Sub PPictureBox_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        PictureBox1.Width = Width - 10
        PictureBox1.Height = Height - 10
        PictureBox1.Left = 5
        PictureBox1.Top = 5
        RaiseEvent ChangesMakeOnControl(Me, e)
    End Sub

    Private Sub PPictureBox_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ParentChanged
        ' A PCanvas parent switches to Edit mode; any other parent removes the menu without
        ' changing the mode.
        If TypeOf Parent Is PCanvas Then
            mode = Operation_Mode.Edit
            AddContextMenu()
        Else
            ContextMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' e is in this control's coordinates, so with the pointer at (120,80) the size becomes 130x90
    ''' and the inner box 120x80, which puts its corner under the pointer.
    ''' </summary>
    Private Sub PPictureBox_MouseMove(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If mode = Operation_Mode.Resize Then
            Width = e.X + 10
            Height = e.Y + 10

        End If
    End Sub

    ''' <summary>
    ''' Ends a resize when the left click lands on the inner box, going back to the saved mode.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs)

        If (e.Button = Windows.Forms.MouseButtons.Left) And (mode = Operation_Mode.Resize) Then
            mode = m_prevModes.Pop()
            Refresh()
        End If
    End Sub
End Class

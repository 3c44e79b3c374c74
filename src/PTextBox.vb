Imports system.runtime.serialization.formatters.binary
Imports system.IO
Imports system.Collections.Specialized
Imports System.ComponentModel
''' <summary>
''' A user control that wraps an inner text box (TextBox1) so it can be placed, moved, resized and
''' restyled on a PCanvas. The mode property drives everything: it sets the cursor and the text
''' box's enabled state, and it rebuilds or removes the context menu. Mouse handlers use the mode to
''' start a drag, or to size the control while it is in Resize mode. Entering Resize pushes the
''' previous mode onto m_prevModes, and the next left click pops it back. Serialize and Deserialize
''' carry the layout, style, text and string properties through CDataToPersist with a
''' BinaryFormatter.
''' </summary>
Public Class PTextBox
    Inherits System.Windows.Forms.UserControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Event ControlDeleted(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ChangedMakeOnControl(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Holds items supplied by callers, kept apart from the built menu so that every rebuild can
    ''' add them again.
    ''' </summary>
    Private Property UserContextMenu() As System.Windows.Forms.ContextMenu
        Get
            Return m_UserContextMenu
        End Get
        Set(ByVal Value As System.Windows.Forms.ContextMenu)
            m_UserContextMenu = Value
        End Set
    End Property
    ''' <summary>
    ''' The item is stored in the user menu first and then the whole context menu is rebuilt, so the
    ''' item shows at once.
    ''' </summary>
    Public Sub AppendContextMenu(ByVal mnuItem As MenuItem)
        UserContextMenu.MenuItems.Add(mnuItem)
        Call AddContextMenu()
    End Sub
    ''' <summary>
    ''' Rebuilds the menu from scratch after disposing the old one. Editing items appear only in
    ''' Edit mode, so in Resize mode only the user items are shown.
    ''' </summary>
    Private Sub AddContextMenu()
        If Not Me.ContextMenu Is Nothing Then
            Me.ContextMenu.Dispose()
            Me.ContextMenu = Nothing
        End If
        Me.ContextMenu = New ContextMenu
        With Me.ContextMenu.MenuItems
            If m_mode = Operation_Mode.Edit Then
                Dim mnuEditFont As MenuItem = .Add("Edit Font")
                .Add("-")
                Dim mnuDelete As MenuItem = .Add("Delete")
                .Add("-")
                Dim mnuBringToFront As MenuItem = .Add("Bring To Front")
                Dim mnuSendToBack As MenuItem = .Add("Send To Back")
                .Add("-")
                Dim mnuResize As MenuItem = .Add("Resize")
                AddHandler mnuEditFont.Click, AddressOf mnuEditFont_Click
                AddHandler mnuDelete.Click, AddressOf mnuDelete_Click
                AddHandler mnuBringToFront.Click, AddressOf mnuBringToFront_Click
                AddHandler mnuSendToBack.Click, AddressOf mnuSendToBack_Click
                AddHandler mnuResize.Click, AddressOf mnuResize_Click
            End If
        End With
        ' A separator goes in only when editing items come before the user items. Clones are added
        ' so the stored items stay in m_UserContextMenu for the next rebuild.
        If Not (m_UserContextMenu Is Nothing) And m_UserContextMenu.MenuItems.Count > 0 Then
            If Me.ContextMenu.MenuItems.Count > 0 Then
                Me.ContextMenu.MenuItems.Add("-")
            End If
            Dim mnuItemsRead As MenuItem
            For Each mnuItemsRead In m_UserContextMenu.MenuItems
                Me.ContextMenu.MenuItems.Add(mnuItemsRead.CloneMenu)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Seeds the dialog with the current text colour. Any result other than Cancel applies both the
    ''' font and the colour, and the dialog is disposed on either path.
    ''' </summary>
    Public Shadows Sub mnuEditFont_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
        Dim uiFonts As New FontDialog
        uiFonts.Color = Me.TextBox1.ForeColor
        If uiFonts.ShowDialog() <> System.Windows.Forms.DialogResult.Cancel Then
            Me.TextBox1.Font = uiFonts.Font
            Me.TextBox1.ForeColor = uiFonts.Color
        End If
        uiFonts.Dispose()
    End Sub
    ''' <summary>
    ''' Removal is left to whoever handles ControlDeleted. The change event follows so listeners
    ''' also see the deletion as an edit.
    ''' </summary>
    Public Shadows Sub mnuDelete_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ControlDeleted(Me, e)
        RaiseEvent ChangedMakeOnControl(Me, e)
    End Sub
    Public Shadows Sub mnuBringToFront_Click(ByVal SEnder As Object, ByVal e As System.EventArgs)
        Me.BringToFront()
    End Sub
    Public Shadows Sub mnuSendToBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SendToBack()
    End Sub
    ''' <summary>
    ''' Saves the current mode so the next left click can restore it. Choosing Resize twice pushes
    ''' two entries.
    ''' </summary>
    Public Shadows Sub mnuResize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        m_prevModes.Push(mode)
        mode = Operation_Mode.Resize
    End Sub
    Public Enum Operation_Mode
        [Normal]
        Edit
        Resize
    End Enum
    Private m_UserContextMenu As New ContextMenu
    Private m_mode As Operation_Mode
    ''' <summary>
    ''' Modes to return to after Resize. Each push in mnuResize_Click is matched by a pop in a
    ''' MouseDown handler.
    ''' </summary>
    Private m_prevModes As New Stack
    ''' <summary>
    ''' Setting the mode always rebuilds the context menu, or in Normal disposes it and leaves none.
    ''' </summary>
    Public Shadows Property mode() As Operation_Mode
        Get
            Return m_mode
        End Get
        Set(ByVal Value As Operation_Mode)
            m_mode = Value
            If m_mode = Operation_Mode.Resize Then
                Me.Cursor = Cursors.SizeNWSE
            Else
                Me.Cursor = Cursors.Default
            End If
            If m_mode = Operation_Mode.Edit Then
                Me.TextBox1.Enabled = False
            Else
                Me.TextBox1.Enabled = False
            End If
            If m_mode = Operation_Mode.Normal Then
                'take off all of the stuff that makes you manipulate the properties of the control's
                If Not (Me.ContextMenu Is Nothing) Then
                    Me.ContextMenu.Dispose()
                End If
                Me.ContextMenu = Nothing
            Else
                AddContextMenu()
            End If
        End Set
    End Property
    Public Property MultiLine() As Boolean
        Get
            Return Me.TextBox1.Multiline
        End Get
        Set(ByVal Value As Boolean)
            Me.TextBox1.Multiline = Value
        End Set
    End Property
    Public Property TextAlign() As System.Windows.Forms.HorizontalAlignment
        Get
            Return Me.TextBox1.TextAlign
        End Get
        Set(ByVal Value As System.Windows.Forms.HorizontalAlignment)
            Me.TextBox1.TextAlign = Value
        End Set
    End Property
    Public Overrides Property Text() As String
        Get
            Return Me.TextBox1.Text
        End Get
        Set(ByVal Value As String)
            Me.TextBox1.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Client coordinates of the last left press, also returned by getLeftMouseDownPos.
    ''' </summary>
    Public m_LeftMouseDownPos As New Point
    ''' <summary>
    ''' Free-form named strings that Serialize and Deserialize carry with the control.
    ''' </summary>
    Private m_properties As NameValueCollection = New NameValueCollection
    ''' <summary>
    ''' The value is converted with CStr, and Set replaces any existing values stored under that
    ''' name.
    ''' </summary>
    Public Function SetStringProperty(ByVal name As String, ByVal value As Object) As Object
        m_properties.Set(name, CStr(value))
    End Function
    ''' <summary>
    ''' An empty collection gives String.Empty. A non-empty collection asked for an unknown name
    ''' gives Nothing.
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
    ''' Copies only the sizes and the inner box's appearance. Text, position, name, string
    ''' properties, alignment and multiline are not copied, and the new instance keeps the default
    ''' mode, Normal.
    ''' </summary>
    Public Function Copy() As PTextBox
        Dim output As New PTextBox
        output.Size = Me.Size
        output.TextBox1.Size = Me.TextBox1.Size
        output.TextBox1.Font = Me.TextBox1.Font
        output.TextBox1.BackColor = Me.TextBox1.BackColor
        output.TextBox1.ForeColor = Me.TextBox1.ForeColor
        output.TextBox1.BorderStyle = Me.TextBox1.BorderStyle
        Return output
    End Function
    ''' <summary>
    ''' Writes one snapshot at the stream's current position and returns the same stream, unrewound.
    ''' </summary>
    Public Function Serialize(ByVal output As System.IO.Stream) As System.IO.Stream
        Dim dd As New BinaryFormatter
        Dim data As New CDataToPersist
        data.Name = Me.Name
        data.Width = Me.Width
        data.Height = Me.Height
        data.Left = Me.Left
        data.Top = Me.Top
        data.BackColor = Me.TextBox1.BackColor
        data.ForeColor = Me.TextBox1.ForeColor
        data.BorderStyle = Me.TextBox1.BorderStyle
        data.Font = Me.TextBox1.Font
        data.Text = Me.TextBox1.Text
        data.StringProperties = m_properties
        data.TextAlign = Me.TextAlign
        data.MultiLine = Me.MultiLine
        dd.Serialize(output, data)
        Return output
    End Function
    ''' <summary>
    ''' Reads one CDataToPersist from the current position and applies it to this instance,
    ''' replacing m_properties with the stored collection. A stream holding a different type makes
    ''' the cast throw.
    ''' </summary>
    Public Function Deserialize(ByVal input As System.IO.Stream) As PTextBox
        Dim dd As New BinaryFormatter
        Dim data As CDataToPersist
        data = CType(dd.Deserialize(input), CDataToPersist)
        Me.Name = data.Name
        Me.Width = data.Width
        Me.Height = data.Height
        Me.Left = data.Left
        Me.Top = data.Top
        Me.TextBox1.BackColor = data.BackColor
        Me.TextBox1.ForeColor = data.ForeColor
        Me.TextBox1.BorderStyle = data.BorderStyle
        Me.TextBox1.Font = data.Font
        Me.TextBox1.Text = data.Text
        m_properties = data.StringProperties
        Me.TextAlign = data.TextAlign
        Me.MultiLine = data.MultiLine
        Return Me
    End Function
    ''' <summary>
    ''' Field holder for BinaryFormatter, which matches fields by name. Adding or renaming a field
    ''' means updating both Serialize and Deserialize.
    ''' </summary>
    <Serializable()> Public Class CDataToPersist
        Public Name As String
        Public Width As Integer
        Public Height As Integer
        Public Left As Integer
        Public Top As Integer
        Public BackColor As Color
        Public ForeColor As Color
        Public BorderStyle As Windows.Forms.BorderStyle
        Public Font As System.Drawing.Font
        Public Text As String
        Public StringProperties As NameValueCollection
        Public TextAlign As System.Windows.Forms.HorizontalAlignment
        Public MultiLine As Boolean
    End Class

    ''' <summary>
    ''' A left click in Resize mode ends resizing. Otherwise the press point is recorded and a drag
    ''' starts: Move inside a PCanvas only when the mode is not Normal, and Copy from any other
    ''' parent.
    ''' </summary>
    Private Sub PTextBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left And mode = Operation_Mode.Resize Then
            ' Pop returns a boxed Object, which is converted back to the enum. An empty stack
            ' would throw InvalidOperationException.
            mode = CType(CInt(m_prevModes.Pop()), Operation_Mode)
            Me.Refresh()
            Exit Sub
        End If
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_LeftMouseDownPos.X = e.X
            m_LeftMouseDownPos.Y = e.Y
            If TypeOf (Me.Parent) Is PCanvas Then
                If mode <> Operation_Mode.Normal Then
                    Me.DoDragDrop(Me, DragDropEffects.Move)
                End If
            Else
                Me.DoDragDrop(Me, DragDropEffects.Copy)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps a 5-pixel margin on each side. For example, a 100x40 control gives a 90x30 text box at
    ''' (5,5). The change event fires on every resize.
    ''' </summary>
    Private Sub PTextBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'whenever a textbox is resized, it runs as a bunch o' times
        Me.TextBox1.Width = Me.Width - 10
        Me.TextBox1.Height = Me.Height - 10
        Me.TextBox1.Left = 5
        Me.TextBox1.Top = 5

        RaiseEvent ChangedMakeOnControl(Me, e)

    End Sub

    ''' <summary>
    ''' Setting Edit already rebuilds the menu through the mode setter, so the explicit call builds
    ''' it a second time. Any other parent only drops the menu, without disposing it or changing the
    ''' mode.
    ''' </summary>
    Private Sub PTextBox_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        If TypeOf (Me.Parent) Is PCanvas Then
            mode = Operation_Mode.Edit
            Call Me.AddContextMenu()
        Else
            Me.ContextMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The pointer position plus 10 becomes the size, so the corner follows the pointer. A pointer
    ''' at (120,50) gives a 130x60 control, and the resize handler then makes the inner box 120x50.
    ''' </summary>
    Private Sub PTextBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If mode = Operation_Mode.Resize Then
            Me.Width = e.X + 10
            Me.Height = e.Y + 10
        End If
    End Sub

    ''' <summary>
    ''' Clicks that land on the inner text box are raised here, not on the user control, so the same
    ''' end-of-resize step is repeated.
    ''' </summary>
    Private Sub TextBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left And mode = Operation_Mode.Resize Then
            mode = CType(CInt(m_prevModes.Pop()), Operation_Mode)
            Me.Refresh()
            Exit Sub
        End If
    End Sub
End Class

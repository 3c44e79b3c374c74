' A user control that draws a line: a single horizontal line across its middle, or a polyline
' through points the user clicks, with its clickable area limited to regions built around each
' segment. The mode property drives most behaviour, because setting it changes the cursor, starts
' or stops the timer that rubber-bands a new segment to the mouse, and rebuilds the context menu.
' Mouse-down ends interactive resizing, appends points, or may start a drag, depending on the
' mode. OnPaint draws from m_points and the shared pen and puts any arrow cap only on the final
' segment. Serialize and Deserialize persist the points, pen, size and arrow direction, and
' Deserialize rebuilds the segment regions through DrawSegment.
#Region " Imports "
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
#End Region

Public Class PLine

    ' User can select one of the following mode
#Region " Operation_Mode "
    ''' <summary>
    ''' The control enters Edit automatically when it is placed on a PCanvas. Resize is entered from
    ''' the menu and left by a left click, which restores the mode saved before resizing.
    ''' </summary>
    Public Enum Operation_Mode
        Normal          ' Normal, symbol cannot be moved or resize
        Edit            ' Symbol can be moved
        Edit_Points     ' Symbol's line control points can be added/removed by clicking mouse
        Resize          ' Symbol can be resized
    End Enum
#End Region

#Region " Members "
    ''' <summary>
    ''' Set only by a left click that reaches the drag branch of PLine_MouseDown; double-clicks,
    ''' resize-ending clicks and point-adding clicks leave it unchanged.
    ''' </summary>
    Dim m_LeftMouseDownPos As Point = New Point()

    Dim m_pen As Pen    ' line weight and style of the line
    ''' <summary>
    ''' A single point means the default horizontal line is drawn instead of a polyline. The height
    ''' used is the one at field initialization, not later sizes.
    ''' </summary>
    Dim m_points() As Point = {New Point(0, Me.Height / 2)}

    'Regions of different segments of the line.
    '------------------------------------------
    Dim m_regions() As Region

    ''' <summary>
    ''' When true, the last drawn segment, or the single default line, ends in an arrow cap.
    ''' </summary>
    Dim m_showArrowAnchor As Boolean = True ' Draws an arrow at the end of the line.
    ''' <summary>
    ''' Used only for the single-point line, where it chooses the drawing direction and so which end
    ''' gets the arrow cap.
    ''' </summary>
    Dim m_showArrowRight As Boolean = True

    'Tracks the mouse in edit points mode.
    '-------------------------------------
    Private WithEvents m_TmrTrackMouse As New Timer

    ''' <summary>
    ''' Radius of the circle DrawSegment adds around each segment's end point, so a value of 5 gives
    ''' a 10-pixel circle that keeps the joint clickable.
    ''' </summary>
    Private Const endPointRadius As Integer = 5

    'resizes contols interactively.
    '------------------------------
    Private WithEvents tmrResize As New Timer

    ''' <summary>
    ''' Raised after deletion, after every resize, and when a menu item actually flips the arrow
    ''' direction.
    ''' </summary>
    Public Event ChangesMakeOnControl(ByVal sender As Object, ByVal e As EventArgs)

    ' Current operation mode
    Dim m_mode As Operation_Mode

    ''' <summary>
    ''' mnuResize_Click pushes the current mode and the click that ends resizing pops it, so each
    ''' push pairs with one pop.
    ''' </summary>
    Private m_prevModes As New Stack

    'User defined context Menu
    '-------------------------
    Private m_UserContextMenu As New ContextMenu
#End Region

#Region " constructor "
    ' constructor
    Public Sub New()
        ' The pen defaults to black, the tracking timer is set up, and the MouseDown and Resize
        ' handlers are attached here instead of with Handles.
        MyBase.New()
        InitializeComponent()

        If m_pen Is Nothing Then
            m_pen = New Pen(Color.Black)
        End If

        ' With a 200 ms interval, the rubber band follows the mouse five times a second while in
        ' Edit_Points mode.
        m_TmrTrackMouse.Interval = 200

        AddHandler MyBase.MouseDown, AddressOf PLine_MouseDown
        AddHandler MyBase.Resize, AddressOf PLine_Resize
    End Sub
#End Region

    ''' <summary>
    ''' Property-grid editor for PenStyle. It shows a modal dialog and returns the pen that dialog
    ''' builds.
    ''' </summary>
    Public Class PenEditor
        Inherits UITypeEditor

        Private service As IWindowsFormsEditorService

        ''' <summary>
        ''' Passes the current width, colour and end-cap setting to FrmLinePenDialog.Execute, then
        ''' turns the Boolean end-cap choice into an arrow or flat cap on the returned pen.
        ''' </summary>
        Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim width As Integer = value.Width
            Dim col As Color = value.Color
            Dim endcap As Boolean = value.endcap
            Dim newpen As Pen = FrmLinePenDialog.Execute(width, col, endcap)
            newpen.EndCap = If(endcap, LineCap.ArrowAnchor, LineCap.Flat)
            value.Color = col
            value.Width = width
            value = newpen
            Return value
        End Function

        ' The pen style is edited in a modal dialog.
        Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
    End Class

#Region "PenStyle"
    'Pen style of the control.
    '--------------------------
    <EditorAttribute(GetType(PLine.PenEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property PenStyle() As Pen
        Get
            Return Me.m_pen
        End Get
        Set(ByVal Value As Pen)

            ' The getter returns the stored pen itself, so changes made through it (as in
            ' Deserialize) affect drawing. The setter stores a clone, so the caller's pen stays
            ' independent of the control.
            m_pen = CType(Value.Clone, Pen)

            ' Draws the updated pen style on the control
            Me.Refresh()

        End Set
    End Property

#End Region

#Region "Origin"
    ' Get/Set origin of the line
    '----------------------------
    Public Property Origin() As Point
        Get
            ' Origin is simply the first entry of m_points. Setting it moves where the polyline
            ' starts, without repainting.
            Return m_points(0)
        End Get
        Set(ByVal Value As Point)

            m_points(0) = Value
        End Set
    End Property
#End Region

#Region "ArrowPointToRight"

    ''' <summary>
    ''' Unlike the menu handlers, this setter neither repaints nor raises ChangesMakeOnControl.
    ''' </summary>
    Public Property ArrowPointToRight() As Boolean
        Get
            Return m_showArrowRight
        End Get
        Set(ByVal Value As Boolean)
            m_showArrowRight = Value
        End Set
    End Property

#End Region

#Region "ShowArrowAnchor"
    Public Property ShowArrowAnchor() As Boolean
        Get
            Return m_showArrowAnchor
        End Get
        Set(ByVal value As Boolean)
            m_showArrowAnchor = value
        End Set
    End Property

#End Region

#Region "mode"

    ''' <summary>
    ''' Setting the mode has side effects beyond storing it: cursor, tracking timer and context menu
    ''' all change with it.
    ''' </summary>
    Public Property mode() As Operation_Mode
        Get
            Return m_mode
        End Get
        Set(ByVal Value As Operation_Mode)
            m_mode = Value
            ' The north-west/south-east cursor matches resizing, in which tmrResize_Tick makes the
            ' bottom-right corner follow the mouse.
            If m_mode = Operation_Mode.Resize Then
                Me.Cursor = Cursors.SizeNWSE
            Else : Me.Cursor = Cursors.Default
            End If

            ' The tracking timer runs only in Edit_Points mode, so the rubber band and its region
            ' updates stop as soon as another mode is set.
            If m_mode = Operation_Mode.Edit_Points Then
                m_TmrTrackMouse.Start()
            Else
                m_TmrTrackMouse.Stop()
            End If

            ' The menu is rebuilt because its built-in items exist only in Edit mode.
            AddContextMenu()
        End Set
    End Property


#End Region

#Region " Contex Menu "
    'Property call for UserContextMenu
    '---------------------------------
    Private Property UserContextMenu() As ContextMenu
        Get
            Return m_UserContextMenu
        End Get
        Set(ByVal Value As ContextMenu)
            m_UserContextMenu = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored items are cloned into the live menu by AddContextMenu, so the menu is rebuilt after
    ''' each addition.
    ''' </summary>
    Public Sub AppendContextMenu(ByVal mnuItem As MenuItem)
        ' Add MenuItem to UserContextMenu
        UserContextMenu.MenuItems.Add(mnuItem)
        ' Add contex menu
        AddContextMenu()
    End Sub

    ''' <summary>
    ''' Disposes any previous menu and builds a new one. Edit mode adds the built-in items, and the
    ''' user's items are appended after them.
    ''' </summary>
    Private Sub AddContextMenu()
        If (Not (ContextMenu) Is Nothing) Then
            ContextMenu.Dispose()
            ContextMenu = Nothing
        End If

        ' Create a context menu based on current mode
        ContextMenu = New ContextMenu

        Const mnuStart As Integer = 0

        Dim mnuBrtToFront, mnuChangeLineStyle, mnuChArrLeft, mnuSendToBack, mnuChArrRight, mnuResize As System.Windows.Forms.MenuItem

        ' add context menu for Canvas
        If m_mode = Operation_Mode.Edit Then

            'Simply remove the current line..
            '---------------------------------
            Dim mnuDelete As System.Windows.Forms.MenuItem = ContextMenu.MenuItems.Add("Delete")

            ContextMenu.MenuItems.Add("-")

            'Code to bring Control in front of all other controls
            '----------------------------------------------------
            mnuBrtToFront = ContextMenu.MenuItems.Add("Bring To Front")
            mnuSendToBack = ContextMenu.MenuItems.Add("Send To Back")

            ContextMenu.MenuItems.Add("-")

            'Change the style of the curr connector.
            '---------------------------------------
            mnuResize = ContextMenu.MenuItems.Add("Resize")
            mnuChangeLineStyle = ContextMenu.MenuItems.Add("Change Style")
            mnuChArrLeft = ContextMenu.MenuItems.Add("Change Arrow Position To Left")
            mnuChArrRight = ContextMenu.MenuItems.Add("Change Arrow Position To Right")

            ' -- MenuItem set up
            ' Item
            '-----
            AddHandler mnuDelete.Click, AddressOf Me.mnuDelete_Click

            ' MenuItem for Canvas
            '------------------
            AddHandler mnuBrtToFront.Click, AddressOf Me.mnuBringToFront_Click
            AddHandler mnuSendToBack.Click, AddressOf Me.mnuSendToBack_Click
            AddHandler mnuResize.Click, AddressOf Me.mnuResize_Click
            AddHandler mnuChangeLineStyle.Click, AddressOf Me.mnuChangeLineStyle_Click
            AddHandler mnuChArrLeft.Click, AddressOf Me.mnuChangeArrowToLeft
            AddHandler mnuChArrRight.Click, AddressOf Me.mnuChangeArrowToRight
        End If

        ' add user context menu.
        ' -------------------------
        If Not (m_UserContextMenu Is Nothing) And _
            (m_UserContextMenu.MenuItems.Count > 0) Then
            ' Because mnuStart is 0, a separator is added only when built-in items already exist,
            ' so outside Edit mode the user's items start the menu directly.
            If ContextMenu.MenuItems.Count > mnuStart Then ContextMenu.MenuItems.Add("-")
            Dim tempMnuItem As System.Windows.Forms.MenuItem
            For Each tempMnuItem In m_UserContextMenu.MenuItems
                ' Each item is copied with CloneMenu, so the originals stay in m_UserContextMenu
                ' for the next rebuild.
                ContextMenu.MenuItems.Add(tempMnuItem.CloneMenu())
            Next tempMnuItem
        End If
    End Sub

#End Region

#Region "ContextMenuHandlers"
    ''' <summary>
    ''' Removes the control from its parent and disposes it before raising the event, so listeners
    ''' receive the already disposed control as sender.
    ''' </summary>
    Public Sub mnuDelete_Click(ByVal Sender As System.Object, ByVal e As EventArgs)
        Dim parentcanvas As Control

        parentcanvas = Me.Parent

        'Removes the current control from the parent control's control collection.
        '-------------------------------------------------------------------------
        parentcanvas.Controls.Remove(Me)
        Me.Dispose()
        RaiseEvent ChangesMakeOnControl(Me, e)
    End Sub

    Public Sub mnuBringToFront_Click(ByVal SEnder As System.Object, ByVal e As EventArgs)
        Me.BringToFront()
    End Sub   ' mnuBringToFront_Click

    Public Sub mnuSendToBack_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        Me.SendToBack()
    End Sub

    ''' <summary>
    ''' The current mode is pushed before mode changes, so the saved value is the mode from before
    ''' resizing. The 100 ms timer then resizes the control to follow the mouse until a left click
    ''' stops it.
    ''' </summary>
    Public Sub mnuResize_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        m_prevModes.Push(mode)
        tmrResize.Interval = 100
        tmrResize.Start()
        mode = Operation_Mode.Resize
    End Sub

    ''' <summary>
    ''' With only the default point, the polyline's origin is moved to the control's centre; for a
    ''' 200 x 100 control that is (100, 50).
    ''' </summary>
    Public Sub mnuEditPoints_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        mode = Operation_Mode.Edit_Points

        If m_points.Length = 1 Then
            Dim mid As Point
            mid = New Point(Me.Width / 2, Me.Height / 2)
            Origin = mid
        End If
    End Sub

    ''' <summary>
    ''' Removes the last point and the last segment region, then rebuilds the control region from
    ''' the remaining segments. With 4 points (indices 0 to 3), ReDim Preserve to 2 keeps 3 points.
    ''' </summary>
    Public Sub mnuUndoLine_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        If m_points.Length > 1 Then
            ReDim Preserve m_points(m_points.Length - 2)
        End If

        If Not m_regions Is Nothing Then

            If m_regions.Length > 1 Then
                ReDim Preserve m_regions(m_regions.Length - 2)

            Else

                If m_regions.Length = 1 Then
                    m_regions = Nothing
                    Me.Refresh()
                End If

            End If

        End If

        If Not m_regions Is Nothing Then
            Me.Region = Nothing

            Dim i As Integer
            ' The union starts from a clone of the first region, so unioning it again in the loop
            ' adds nothing new.
            Dim reg As Region = m_regions(0).Clone

            For i = 0 To m_regions.Length - 1 Step 1
                reg.Union(m_regions(i))
            Next

            Me.Region = reg
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The event fires only when the direction actually changes, but the control repaints either
    ''' way.
    ''' </summary>
    Public Sub mnuChangeArrowToRight(ByVal sender As System.Object, ByVal e As EventArgs)
        If Not m_showArrowRight Then
            RaiseEvent ChangesMakeOnControl(Me, e)
        End If
        m_showArrowRight = True

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Mirrors mnuChangeArrowToRight: the event fires only when the arrow was pointing right
    ''' before.
    ''' </summary>
    Public Sub mnuChangeArrowToLeft(ByVal sender As System.Object, ByVal e As EventArgs)
        If m_showArrowRight Then
            RaiseEvent ChangesMakeOnControl(Me, e)
        End If

        m_showArrowRight = False

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the pen dialog at the control's top-left corner, then reads the width, colour and
    ''' arrow choice back from the dialog's controls after it closes; CInt converts the width text.
    ''' </summary>
    Public Sub mnuChangeLineStyle_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim frmLn As New FrmLinePenDialog(m_pen.Width, m_pen.Color, m_showArrowAnchor)
        frmLn.Location = New Point(Me.Left, Me.Top)
        frmLn.ShowDialog()

        m_pen.Width = CInt(frmLn.cmbWidth.Text)
        m_pen.Color = frmLn.txtColor.BackColor
        m_showArrowAnchor = frmLn.chkShowArrow.Checked
        frmLn.Dispose()
        Refresh()
    End Sub

#End Region

#Region "ParentChanged"

    ''' <summary>
    ''' Placing the line on a PCanvas switches it to Edit mode, which also builds the edit context
    ''' menu. Other parents leave the mode as it was.
    ''' </summary>
    Private Sub PLine_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If TypeOf (Me.Parent) Is PCanvas Then
            mode = Operation_Mode.Edit
        End If
    End Sub

#End Region

#Region " Double Click "

    Public Event DoubleClick( _
                 ByVal Sender As Object, _
                 ByVal e As EventArgs)

    ''' <summary>
    ''' LastClickTime is Static, so it keeps its value between calls for this instance. Clicks at 0
    ''' ms and 250 ms make the second a double click; a third at 400 ms is only 150 ms after the
    ''' second, so it also counts.
    ''' </summary>
    Private Function IsDoubleClick() As Boolean
        Static LastClickTime As DateTime

        Dim ts As New TimeSpan(0, 0, 0, 0, 300)


        ' Any mouse button counts here, because the check runs before the button is tested.
        If ts > Now.Subtract(LastClickTime) Then
            LastClickTime = Now
            RaiseEvent DoubleClick(Me, Nothing)

            Return True
        End If

        LastClickTime = Now

        Return False

    End Function

#End Region

#Region " Mouse "

    Private Sub PLine_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

        ' The double-click test runs first, so a quick second click neither adds a point nor
        ' starts a drag.
        If IsDoubleClick() Then
            Return
        ElseIf e.Button = MouseButtons.Left And mode = Operation_Mode.Resize Then
            ' The left click that ends resizing restores the mode from before mnuResize_Click.
            tmrResize.Stop()
            mode = m_prevModes.Pop()
            Refresh()
        ElseIf e.Button = MouseButtons.Left And mode = Operation_Mode.Edit_Points Then
            ' Appends the point and the region of its segment from the previous point.
            ReDim Preserve m_points(m_points.Length)
            m_points(m_points.Length - 1) = e.Location
            ' Region i covers the segment from point i to point i+1. With 3 points the bound is 1,
            ' so region 1 joins point 1 to the new point.
            ReDim Preserve m_regions(m_points.Length - 2)
            m_regions(m_points.Length - 2) = DrawSegment(m_points(m_points.Length - 2), e.Location)

            ' Starting from an empty rectangle makes only the segment bands, and not the whole
            ' control, hit-testable. Null slots are skipped.
            Dim reg As New Region(Rectangle.Empty)
            For Each segment As Region In m_regions
                If Not segment Is Nothing Then reg.Union(segment)
            Next
            Me.Region = reg
            Refresh()
        ElseIf e.Button = MouseButtons.Left Then
            ' On a PCanvas the line is dragged as a move, except in Normal mode, where no drag
            ' starts. Any other parent offers it as a copy.
            m_LeftMouseDownPos = e.Location
            If TypeOf Parent Is PCanvas Then
                If mode <> Operation_Mode.Normal Then
                    DoDragDrop(Me, DragDropEffects.Move)
                End If
            Else
                DoDragDrop(Me, DragDropEffects.Copy)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every size change repaints the line and notifies listeners, including each step of
    ''' interactive resizing.
    ''' </summary>
    Private Sub PLine_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Refresh()
        RaiseEvent ChangesMakeOnControl(Me, e)
    End Sub

#End Region

#Region "TrackMouse"

    ''' <summary>
    ''' Region of the rubber-band segment from the previous tick. It is excluded on the next tick,
    ''' so the old band does not stay clickable.
    ''' </summary>
    Private TrackReg As Region

    ''' <summary>
    ''' Takes the current region, removes the old band, adds a band from the last point to the
    ''' mouse, and repaints only that area. If the control region or m_regions is still Nothing, the
    ''' caught NullReferenceException ends the tick.
    ''' </summary>
    Private Sub m_TmrTrackMouse_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TmrTrackMouse.Tick

        Try

            'Current position of the mouse.
            '------------------------------
            Dim currMousepos As Point = PointToClient(Control.MousePosition)

            Dim reg1 As Region = Region.Clone

            If Not TrackReg Is Nothing Then reg1.Exclude(TrackReg)

            TrackReg = DrawSegment(m_points(m_points.Length - 1), currMousepos, LineCap.Flat)

            reg1.Union(TrackReg)

            Invalidate(TrackReg)


            ''Union of all regions.
            ''---------------------
            Dim i As Integer

            ''Union of the rubber band and the regions.
            ''----------------------------------------
            For i = 0 To m_regions.Length - 1 Step 1
                ' The segments are unioned back in because the exclusion may have cut into
                ' segments that overlapped the old band.
                If Not (m_regions(i) Is Nothing) Then
                    reg1.Union(m_regions(i))
                End If
            Next i

            Me.Region = reg1

        Catch ex As NullReferenceException

        End Try
    End Sub

#End Region

#Region "resize"

    'resizes the line.
    '-----------------

#Region "NoSerialization"


#Region "PLine_Resize"
    ''' <summary>
    ''' Sizes the control so its bottom-right corner follows the mouse in parent coordinates, with 5
    ''' pixels to spare. For Left = 50 and mouse X = 250, the width becomes 205.
    ''' </summary>
    Private Sub tmrResize_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrResize.Tick

        If Not Me.Parent Is Nothing Then

            Dim parentControl As Control = Parent

            Me.Width = parentControl.PointToClient(Control.MousePosition).X - Me.Left + 5
            Me.Height = parentControl.PointToClient(Control.MousePosition).Y - Me.Top + 5

            ' While resizing, the whole rectangle, 5 pixels larger each way, is made hit-testable
            ' instead of only the segment bands.
            Me.Region = New Region(New Rectangle(0, 0, Me.Width + 5, Me.Height + 5))


        End If


    End Sub

#End Region

#End Region


#End Region

    ''' <summary>
    ''' Returns a clickable band around the segment, offset by the pen width, united with a circle
    ''' at the end point.
    ''' </summary>
    Private Function DrawSegment(ByVal startPoint As Point, ByVal endPoint As Point, Optional ByVal penEndCap As LineCap = LineCap.Flat) As Region

        ''Providing some gap for the border.
        ''----------------------------------
        Dim PenBorder As Integer = CInt(m_pen.Width)

        Dim topLeft As Point
        Dim bottomLeft As Point
        Dim bottomRight As Point
        Dim topRight As Point

        ' When both coordinates grow together, the corners are offset across that diagonal. With
        ' width 2, (0,0) to (10,10) gives (-2,2), (2,-2), (12,8), (8,12). Otherwise, (0,5) to
        ' (10,5) gives (-2,3), (2,7), (12,7), (8,3), a band from y 3 to 7.
        If (startPoint.Y < endPoint.Y And startPoint.X < endPoint.X) Or (startPoint.Y > endPoint.Y And startPoint.X > endPoint.X) Then

            topLeft = New Point(startPoint.X - PenBorder, startPoint.Y + PenBorder)
            bottomLeft = New Point(startPoint.X + PenBorder, startPoint.Y - PenBorder)
            bottomRight = New Point(endPoint.X + PenBorder, endPoint.Y - PenBorder)
            topRight = New Point(endPoint.X - PenBorder, endPoint.Y + PenBorder)

        Else

            topLeft = New Point(startPoint.X - PenBorder, startPoint.Y - PenBorder)
            bottomLeft = New Point(startPoint.X + PenBorder, startPoint.Y + PenBorder)
            bottomRight = New Point(endPoint.X + PenBorder, endPoint.Y + PenBorder)
            topRight = New Point(endPoint.X - PenBorder, endPoint.Y - PenBorder)

        End If

        Dim vLines As Point() = {topLeft, bottomLeft, bottomRight, topRight}

        ' One closed figure: the start point, three line points, the last closing the band.
        Dim types As Byte() = {0, 1, 1, 129}

        Dim path As New GraphicsPath(vLines, types)

        Dim reg As New Region(path)
        path.Dispose()

        path = New GraphicsPath()

        ' The circle is centred on the end point, with radius endPointRadius, so the joint between
        ' segments stays clickable.
        path.AddEllipse(endPoint.X - endPointRadius, endPoint.Y - endPointRadius, 2 * endPointRadius, 2 * endPointRadius)

        reg.Union(New Region(path))
        path.Dispose()

        Return reg

    End Function


    ' Serialization of the drawing object
    '------------------------------------
    <Serializable()> _
    Private Class CDataToPersist
        ' Modifiable control properties...
        Public Name As String

        Public Location As Point
        Public Size As Size
        ''' <summary>
        ''' Only the pen's width, as an Integer, and its colour are stored; cap and dash settings
        ''' are not persisted.
        ''' </summary>
        Public penWidth As Integer
        Public penColor As Color
        Public points() As Point
        Public ShowArrowRight As Boolean

    End Class

    ' Limits deserialization to the types of the persisted line data.
    '----------------------------------------------------------------
    Private Class CDataBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Removing "[]" lets Point arrays match Point. Returning Nothing for an accepted type lets
        ''' the formatter resolve it in its default way, and any other type name throws.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim baseName As String = typeName.Replace("[]", "")
            If baseName = GetType(CDataToPersist).FullName OrElse baseName = GetType(Point).FullName OrElse _
                baseName = GetType(Size).FullName OrElse baseName = GetType(Color).FullName Then
                Return Nothing
            End If
            Throw New System.Runtime.Serialization.SerializationException("Unexpected type in line data: " & typeName)
        End Function
    End Class


    ''' <summary>
    ''' Writes the name, location, size, pen width and colour, points and arrow direction as one
    ''' object, and returns the same stream, positioned after the data.
    ''' </summary>
    Public Function Serialize(ByRef output As System.IO.Stream) As System.IO.Stream
        Dim b As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()

        Dim data As New PLine.CDataToPersist

        data.Name = Name
        data.Location = Me.Location
        data.Size = Me.Size
        data.penWidth = PenStyle.Width
        data.penColor = PenStyle.Color
        data.points = m_points
        data.ShowArrowRight = m_showArrowRight

        ' Serializes the control into a collection of streams.
        '-----------------------------------------------------
        b.Serialize(output, data)

        Return output
    End Function

    'Reads the line values from the stream.
    '---------------------------------------
    Public Function Deserialize(ByVal input As System.IO.Stream) As PLine

        Dim b As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        ' The binder restricts deserialization to the persisted data class and the Point, Size and
        ' Color types it contains.
        b.Binder = New CDataBinder()

        Dim data As CDataToPersist

        data = CType(b.Deserialize(input), PLine.CDataToPersist)


        Name = data.Name
        Me.Location = data.Location
        Me.Size = data.Size
        ' Width and colour are set on the stored pen through the PenStyle getter, so they apply to
        ' drawing directly.
        PenStyle.Width = data.penWidth
        PenStyle.Color = data.penColor
        m_points = data.points
        m_showArrowRight = data.ShowArrowRight


        'Rebuild the regions of the line segments.
        '-----------------------------------------
        ReDim Preserve m_regions(m_points.Length - 1)

        Dim l As Integer

        For l = 0 To m_points.Length - 2 Step 1
            Dim lc As LineCap

            ' Only the last segment is given the arrow cap, matching the way OnPaint draws.
            If l = m_points.Length - 2 Then
                If m_showArrowAnchor Then lc = LineCap.ArrowAnchor
            Else
                lc = LineCap.Flat
            End If

            m_regions(l) = DrawSegment(m_points(l), m_points(l + 1), lc)
        Next

        Me.Region = Nothing

        Dim reg As Region
        ' The union starts from a clone of the first segment's region and then adds every non-null
        ' region.
        If Not m_regions(0) Is Nothing Then reg = m_regions(0).Clone
        Dim m As Integer

        For m = 0 To m_regions.Length - 1 Step 1
            If Not m_regions(m) Is Nothing Then reg.Union(m_regions(m))
        Next


        Me.Region = reg

        Return Me


    End Function

    'Creates a copy control.
    '------------------------
    Public Function Copy() As PLine

        ' Copies size, background image, a cloned points array and a new pen with the same colour
        ' and width, plus cloned user menu items. Location, segment regions and arrow settings
        ' keep the new control's defaults.
        Dim NewPl As New PLine

        NewPl.BackgroundImage = Me.BackgroundImage

        NewPl.Size = Me.Size

        ' Copy points from the other control.
        '------------------------------------
        NewPl.m_points = CType(m_points.Clone(), Point())


        Dim newP As New Pen(PenStyle.Color, PenStyle.Width)
        NewPl.PenStyle = newP

        If Not m_UserContextMenu Is Nothing Then

            ' The copied items reach the new control's live menu only when its AddContextMenu
            ' runs, for example when its mode is set.
            NewPl.m_UserContextMenu = New ContextMenu
            Dim tempMnuItem As System.Windows.Forms.MenuItem

            For Each tempMnuItem In m_UserContextMenu.MenuItems
                NewPl.m_UserContextMenu.MenuItems.Add(tempMnuItem.CloneMenu())
            Next tempMnuItem

        End If

        Return NewPl


    End Function

#Region "GetLeftMouseDownPos"

    ''' <summary>
    ''' Point within this control where the last drag-starting left click happened.
    ''' </summary>
    Public Function getLeftMouseDownPos() As Point
        Return m_LeftMouseDownPos
    End Function

#End Region

#Region "OnPaint"

    ' Respond to the Paint event.
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' In Edit_Points mode a line is drawn from the last point to the mouse. With only the
        ' first point, the control region becomes the rubber-band region, so the band is
        ' clickable.
        MyBase.OnPaint(e)

        'adds the new line to the PLine control
        If mode = Operation_Mode.Edit_Points Then
            Dim pos As Point = PointToClient(Control.MousePosition)

            e.Graphics.DrawLine(PenStyle, m_points(m_points.Length - 1), pos)

            If m_points.Length = 1 Then
                If Not TrackReg Is Nothing Then Me.Region = TrackReg.Clone
            End If
        End If

        ' The single-point line runs across the middle. For a 100 x 20 control pointing right it
        ' goes from (0,10) to (100,10), so the end cap lands at x = 100; pointing left reverses
        ' the ends.
        If m_points.Length = 1 Then

            If m_showArrowAnchor Then PenStyle.EndCap = LineCap.ArrowAnchor

            If m_showArrowRight Then
                e.Graphics.DrawLine(PenStyle, 0, Me.Height \ 2, Me.Width, Me.Height \ 2)
            Else
                e.Graphics.DrawLine(PenStyle, Me.Width, Me.Height \ 2, 0, Me.Height \ 2)
            End If


            ''Setting to region.
            ''------------------
            Me.Region = e.Graphics.Clip

            ' The cap is reset because the pen is shared, so the next drawing does not inherit the
            ' arrow.
            PenStyle.EndCap = LineCap.Flat

        ElseIf m_points.Length > 1 Then

            'Draws all the lines.
            '---------------------
            Dim k As Integer

            ' The cap is set on every segment because the shared pen keeps its last cap: flat for
            ' inner segments, and an arrow on the last one only when the arrow is shown.
            For k = 0 To m_points.Length - 2 Step 1
                If k = m_points.Length - 2 Then
                    PenStyle.EndCap = If(m_showArrowAnchor, LineCap.ArrowAnchor, LineCap.Flat)
                Else
                    PenStyle.EndCap = LineCap.Flat
                End If
                e.Graphics.DrawLine(PenStyle, m_points(k), m_points(k + 1))
            Next
        End If
    End Sub ' OnPaint

#End Region

    ''' <summary>
    ''' Stops the tracking timer so its tick no longer runs after the control is disposed.
    ''' </summary>
    Private Sub PLine_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        m_TmrTrackMouse.Stop()
    End Sub

    Private Sub PLine_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class

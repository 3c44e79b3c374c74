Imports System.Drawing.Imaging
Imports System.IO
Imports System.Collections.Specialized

Public Class PMachine

    ''' <summary>
    ''' Unscaled source image from which ShiftColor, the resize-ending click and Deserialize build
    ''' new backgrounds; BackgroundImageChanged replaces it only when m_keepOrigImage is clear, so
    ''' derived images never become the source.
    ''' </summary>
    Private m_origBackgroundImage As Image
    ' Set just before the control shows an image it made from m_origBackgroundImage, which then stays.
    Private m_keepOrigImage As Boolean
    ''' <summary>
    ''' Drives live resizing: mnuResize_Click starts it at 100 ms, each tick follows the pointer,
    ''' and a left click in Resize mode stops it.
    ''' </summary>
    Private WithEvents tmrResize As New Windows.Forms.Timer
    ''' <summary>
    ''' When True, SetRegionToBackgroundImage shapes the control from its image; it is switched off
    ''' for good if building that region overflows.
    ''' </summary>
    Private m_AllowIrregularShape As Boolean = True
    ''' <summary>
    ''' Caller-supplied items; AddContextMenu shows clones of them, so these originals survive every
    ''' rebuild of the live menu.
    ''' </summary>
    Private m_UserContextMenu As New Windows.Forms.ContextMenu
    Private m_mode As Operation_Mode
    ''' <summary>
    ''' Modes saved on entering Resize and popped by the click that ends it, so the control goes
    ''' back to the mode it had before.
    ''' </summary>
    Private m_prevModes As New Stack
    Public m_LeftMouseDownPos As New Point

    ''' <summary>
    ''' Shadows the base DoubleClick; it is raised by IsDoubleClick from MouseDown.
    ''' </summary>
    Public Shadows Event DoubleClick(ByVal Sender As Object, ByVal e As System.EventArgs)
    'Create an array of colors that is the same dimensions as the image.
    'Use this to store the "original" colors of the picture.
    Private m_ImgLastColor(0, 0) As Color

    Private m_properties As New NameValueCollection

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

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
    ''' Disposes the old menu and builds a new one. Edit mode gets Delete, Bring To Front, Send To
    ''' Back and Resize, split by separators. The user items follow, behind a separator only when
    ''' edit items come before them, so in Normal or Resize mode the menu holds only the user items.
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
                ' Clones keep the originals in m_UserContextMenu, because a MenuItem belongs to
                ' one menu at a time and the live menu is disposed on each rebuild.
                ContextMenu.MenuItems.Add(currMnuItem.CloneMenu)
            Next
        End If
    End Sub

    Public Sub mnuDelete_Click(ByVal Sender As Object, ByVal e As EventArgs)
        ' Needs a non-null Parent; the control leaves its container before it is disposed.
        Parent.Controls.Remove(Me)
        Dispose()
    End Sub

    Public Sub mnuBringToFront_Click(ByVal SEnder As Object, ByVal e As EventArgs)
        BringToFront()
    End Sub

    Public Sub mnuSendToBack_Click(ByVal sender As Object, ByVal e As EventArgs)
        SendToBack()
    End Sub

    Public Sub mnuResize_Click(ByVal sender As Object, ByVal e As EventArgs)
        m_prevModes.Push(mode)
        tmrResize.Interval = 100
        tmrResize.Start()
        mode = Operation_Mode.Resize
        ' A full rectangle replaces the shaped region so the growing control is not clipped to its
        ' old outline.
        Region = New Region(New Rectangle(0, 0, Width, Height))
    End Sub

    ''' <summary>
    ''' Each assignment resets the cursor and rebuilds the context menu.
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
            AddContextMenu()
        End Set
    End Property

    ''' <summary>
    ''' A press counts as a double click when the press before it came less than 300 ms earlier.
    ''' Example: presses at 0 and 250 ms raise DoubleClick and return True, while a press at 400 ms
    ''' returns False. LastClick starts at the minimum date, so the first press never counts, and it
    ''' is updated either way.
    ''' </summary>
    Private Function IsDoubleClick() As Boolean
        Static LastClick As Date
        Dim maxTimeDifference As TimeSpan = New TimeSpan(0, 0, 0, 0, 300)
        If TimeSpan.Compare(maxTimeDifference, Now.Subtract(LastClick)) > 0 Then
            LastClick = Now
            RaiseEvent DoubleClick(Me, Nothing)
            Return True
        Else
            LastClick = Now
            Return False
        End If
    End Function

    Private Sub PMachine_MouseDown(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

        ' The second press of a pair neither ends a resize nor starts a drag.
        If IsDoubleClick() Then
            Return
        ElseIf (e.Button = Windows.Forms.MouseButtons.Left) And (mode = Operation_Mode.Resize) Then
            tmrResize.Stop()

            mode = m_prevModes.Pop()

            ' Scaling from the untouched original, not from the current image, keeps repeated
            ' resizes from compounding quality loss.
            Dim newImg As Image = m_origBackgroundImage.GetThumbnailImage(Width, Height, Nothing, System.IntPtr.Zero)
            ' Set just before the assignment so BackgroundImageChanged keeps the original instead
            ' of taking on the thumbnail.
            m_keepOrigImage = True
            BackgroundImage = newImg
            SetRegionToBackgroundImage(True)

        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            m_LeftMouseDownPos.X = e.X
            m_LeftMouseDownPos.Y = e.Y
            ' On a PCanvas the control moves only outside Normal mode; with any other parent it is
            ' the source of a copy drag.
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
    ''' A PCanvas parent puts the control in Edit mode; any other parent removes the menu but leaves
    ''' the mode unchanged.
    ''' </summary>
    Private Sub PMachine_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.ParentChanged
        If TypeOf Parent Is PCanvas Then
            mode = Operation_Mode.Edit
            AddContextMenu()
        Else
            ContextMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the colors saved by the last ShiftColor back pixel by pixel. If the array is smaller
    ''' than the image, the exception is swallowed and the half-filled bitmap is dropped, so the
    ''' background stays as it was.
    ''' </summary>
    Public Function RestoreLastColor() As Object
        Dim bm As Bitmap = New Bitmap(BackgroundImage.Width, BackgroundImage.Height)
        Dim XCount As Integer
        Dim YCount As Integer

        Try
            For XCount = 0 To bm.Width - 1
                For YCount = 0 To bm.Height - 1
                    bm.SetPixel(XCount, YCount, m_ImgLastColor(XCount, YCount))
                Next
            Next

            m_keepOrigImage = True
            BackgroundImage = bm
            Refresh()

        Catch ex As IndexOutOfRangeException
            'do nothing. End sub
            'Control click in upper left corner of control will cause this.
        End Try

    End Function

    ''' <summary>
    ''' Each channel of the original image, scaled to the current size, gets its offset and is
    ''' clamped to 0..255. Example: R=250 with red 20 gives 270, which is clamped to 255. Because
    ''' the work starts from the original, calling ShiftColor(red:=20) twice leaves red 20 above the
    ''' original, not 40.
    ''' </summary>
    Public Function ShiftColor(Optional ByVal alpha As Int32 = 0, Optional ByVal red As Int32 = 0, Optional ByVal green As Int32 = 0, Optional ByVal blue As Int32 = 0) As Int32
        'Shift the RBG values of each pixel in the Bitmap that makes up the background image of
        'this control to adjust the brightness level

        Dim bm As System.Drawing.Bitmap = New Bitmap(m_origBackgroundImage, BackgroundImage.Size)
        ' ReDim takes upper bounds, so the array is one larger than the bitmap in each dimension.
        ReDim m_ImgLastColor(bm.Width, bm.Height)

        Dim XCount As Int32
        Dim YCount As Int32
        Dim newAlpha As Int32
        Dim newRED As Int32
        Dim newGRN As Int32
        Dim newBLU As Int32
        Dim objColor As Color
        Dim currColor As Color

        For XCount = 0 To bm.Width - 1
            For YCount = 0 To bm.Height - 1
                currColor = bm.GetPixel(XCount, YCount)
                newAlpha = currColor.A + alpha
                newRED = currColor.R + red
                newGRN = currColor.G + green
                newBLU = currColor.B + blue

                m_ImgLastColor(XCount, YCount) = currColor
                If newAlpha < 0 Then newAlpha = 0
                If newAlpha > 255 Then newAlpha = 255

                If newRED < 0 Then newRED = 0
                If newRED > 255 Then newRED = 255

                If newGRN < 0 Then newGRN = 0
                If newGRN > 255 Then newGRN = 255

                If newBLU < 0 Then newBLU = 0
                If newBLU > 255 Then newBLU = 255

                objColor = Color.FromArgb(newAlpha, newRED, newGRN, newBLU)

                bm.SetPixel(XCount, YCount, objColor)
            Next
        Next

        m_keepOrigImage = True
        BackgroundImage = bm
        Refresh()

        Return 0
    End Function

    Public Function getLeftMouseDownPos() As Point
        Return m_LeftMouseDownPos
    End Function

    ''' <summary>
    ''' The copy gets the same image reference, the size, the shape flag and clones of the user
    ''' items; name, location, mode and string properties are not carried over.
    ''' </summary>
    Public Function Copy() As PMachine
        Dim newCopy As New PMachine
        newCopy.BackgroundImage = BackgroundImage
        newCopy.Size = Size
        newCopy.AllowIrregularShape = AllowIrregularShape
        If m_UserContextMenu IsNot Nothing Then
            newCopy.m_UserContextMenu = New Windows.Forms.ContextMenu
            For Each currMnuItem As Windows.Forms.MenuItem In m_UserContextMenu.MenuItems
                newCopy.m_UserContextMenu.MenuItems.Add(currMnuItem.CloneMenu)
            Next
        End If

        Return newCopy

    End Function

    ''' <summary>
    ''' Writes name, location, size, tab index, string properties and the shape flag with
    ''' BinaryFormatter; the image is not written.
    ''' </summary>
    Public Function Serialize(ByRef output As Stream) As Stream

        Dim s As New Formatters.Binary.BinaryFormatter
        Dim PersistMe As New CDataToPersist

        PersistMe.Name = Name
        PersistMe.Location = Location
        PersistMe.Size = Size
        PersistMe.TabIndex = TabIndex
        PersistMe.StringProperties = m_properties
        PersistMe.AllowIrregularShape = m_AllowIrregularShape
        s.Serialize(output, PersistMe)

        Return output
    End Function

    ''' <summary>
    ''' Restores the fields written by Serialize, then rescales the existing original to the
    ''' restored size; m_origBackgroundImage must already be set, since the stream holds no image.
    ''' </summary>
    Public Function Deserialize(ByVal input As Stream) As PMachine
        Dim s As New Formatters.Binary.BinaryFormatter
        Dim PersistMe As CDataToPersist

        PersistMe = s.Deserialize(input)
        Name = PersistMe.Name
        Location = PersistMe.Location
        Size = PersistMe.Size
        TabIndex = PersistMe.TabIndex
        m_properties = PersistMe.StringProperties
        m_AllowIrregularShape = PersistMe.AllowIrregularShape
        Dim newImg As Image = m_origBackgroundImage.GetThumbnailImage(Width, Height, Nothing, System.IntPtr.Zero)
        m_keepOrigImage = True
        BackgroundImage = newImg

        Return Me
    End Function

    ''' <summary>
    ''' When both Flag and the shape setting are True, the control is clipped to MakeRegion's
    ''' result. An OverflowException turns irregular shapes off and falls back to the full
    ''' rectangle, which is also used in every other case.
    ''' </summary>
    Public Function SetRegionToBackgroundImage(ByVal Flag As Boolean) As Object
        If Flag And m_AllowIrregularShape Then
            Region = Nothing
            Try
                Region = MakeRegion(BackgroundImage)
            Catch ex As OverflowException
                AllowIrregularShape = False
                Region = New Region(New Rectangle(0, 0, Width, Height))
            End Try

        Else
            Region = New Region(New Rectangle(0, 0, Width, Height))
        End If
    End Function

    ''' <summary>
    ''' NameValueCollection.Set replaces any earlier value for the key.
    ''' </summary>
    Public Function SetStringProperty(ByVal name As String, ByVal value As Object) As Object
        m_properties.Set(name, CStr(value))
    End Function

    Public Function GetStringProperty(ByVal name As String) As String
        Return m_properties(name)
    End Function

    ''' <summary>
    ''' Its fields fix the BinaryFormatter layout, so renaming or removing one stops older streams
    ''' from loading.
    ''' </summary>
    <Serializable()> Private Class CDataToPersist
        Public Name As String
        Public Location As Point
        Public Size As Size
        Public TabIndex As Int32
        Public StringProperties As NameValueCollection
        Public AllowIrregularShape As Boolean
    End Class
    'Code has been modified to allow for the replacement of the default
    'contexmenu. It still remains serializable.

    Public Property AllowIrregularShape() As Boolean
        Get
            Return m_AllowIrregularShape
        End Get
        Set(ByVal Value As Boolean)

            m_AllowIrregularShape = Value

        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public Overrides Property ContextMenu() As Windows.Forms.ContextMenu
        Get
            Return MyBase.ContextMenu
        End Get
        Set(ByVal Value As Windows.Forms.ContextMenu)
            MyBase.ContextMenu = Value
        End Set
    End Property

    ''' <summary>
    ''' Normal is the zero value, so a new control starts in Normal.
    ''' </summary>
    Public Enum Operation_Mode As Integer
        Normal
        Edit
        Resize
    End Enum

    'replacement code on 09.28.2011 to accommodate the timer
    'object to resize the PMachine control
    Private Sub PMachine_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        SetRegionToBackgroundImage(True)
    End Sub

    Private Sub PMachine_BackgroundImageChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.BackgroundImageChanged
        ' A derived image clears the one-shot flag and leaves the original in place; any other
        ' image becomes the new original. The region is rebuilt after every change.
        If m_keepOrigImage Then m_keepOrigImage = False Else m_origBackgroundImage = BackgroundImage
        SetRegionToBackgroundImage(True)
    End Sub

    ''' <summary>
    ''' Puts the bottom-right corner 5 pixels past the pointer, in parent coordinates. Example: with
    ''' Left 100 and the pointer at parent x 260, Width becomes 165. The region gets 5 more pixels
    ''' of padding.
    ''' </summary>
    Private Sub tmrResize_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrResize.Tick
        If Not (Parent Is Nothing) Then
            Dim parentControl As Control = Parent
            Width = parentControl.PointToClient(MousePosition).X - Left + 5
            Height = parentControl.PointToClient(MousePosition).Y - Top + 5
            Region = New Region(New Rectangle(0, 0, Width + 5, Height + 5))
        End If
    End Sub
End Class

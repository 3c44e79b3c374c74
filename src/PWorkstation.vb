Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports System.ComponentModel


''' <summary>
''' Shows one workstation image. The mode decides the context menu, the cursor, and whether a mouse
''' drag moves the control on a canvas.
''' </summary>
Public Class PWorkstation

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The mode is still Normal here and the user menu is empty, so the control starts with an
        ' empty context menu.
        Call AddContextMenu()
    End Sub

    ' This is the class to use inorder to serialize an object of this class
    <Serializable()> _
    Private Class CDataToPersist
        ''' <summary>
        ''' Only these fields are saved. The background image is not, so Deserialize rebuilds it
        ''' from the image the control already holds.
        ''' </summary>
        Public Name As String
        Public Location As Point
        Public Size As Size
        Public TabIndex As Integer
        Public StringProperties As System.Collections.Specialized.NameValueCollection
        Public AllowIrregularShape As Boolean
    End Class

    ' Limits the types that may be read back from a persisted workstation
    ' to those that make up CDataToPersist and its property collection
    Private NotInheritable Class PersistedDataBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Every type in a saved workstation's object graph must be listed here or Deserialize
        ''' throws. A new field in CDataToPersist needs its type added here.
        ''' </summary>
        Private Shared ReadOnly s_allowedTypes As Type() = { _
            GetType(CDataToPersist), _
            GetType(Point), _
            GetType(Size), _
            GetType(System.Collections.Specialized.NameValueCollection), _
            GetType(System.Collections.ArrayList), _
            GetType(String), _
            GetType(String()), _
            GetType(Object()), _
            GetType(Boolean), _
            GetType(Integer), _
            GetType(System.Collections.CaseInsensitiveHashCodeProvider), _
            GetType(System.Collections.CaseInsensitiveComparer), _
            GetType(System.Globalization.CompareInfo), _
            GetType(System.Globalization.SortVersion), _
            GetType(Guid)}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' With throwOnError False, an unresolvable name yields Nothing and ends in the
            ' SerializationException below.
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
            ' StringComparer subclasses are accepted only from the assembly that defines
            ' StringComparer, so a saved property collection can restore its key comparer.
            If t IsNot Nothing AndAlso _
               (Array.IndexOf(s_allowedTypes, t) >= 0 OrElse _
                (t.Assembly Is GetType(StringComparer).Assembly AndAlso GetType(StringComparer).IsAssignableFrom(t))) Then
                Return t
            End If
            Throw New SerializationException("Unexpected type in persisted workstation data: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Source image for resize thumbnails and tinting. It is replaced each time BackgroundImage
    ''' is set from outside the control.
    ''' </summary>
    Private m_origBackgroundImage As Image
    ' Set just before the control shows an image it made from m_origBackgroundImage, which then stays.
    Private m_keepOrigImage As Boolean

    'creates a timer that is used to control the resizing of the controls
    Private WithEvents tmrResize As New Timer

    ''' <summary>
    ''' When True, the region follows the image shape. It is switched off if building that shape
    ''' overflows.
    ''' </summary>
    Private m_AllowIrregularShape As Boolean = True

    ' this context menu is appended to the control's base context menu
    ' if the user wants to add an extra option to the context menu then he
    ' should call the Appendcontextmenu function.
    Private m_UserContextMenu As New ContextMenu

    Private Property UserContextMenu() As ContextMenu
        Get
            Return m_UserContextMenu
        End Get
        Set(ByVal Value As ContextMenu)
            m_UserContextMenu = Value
        End Set
    End Property


    ''' <summary>
    ''' The menu is rebuilt at once so the new item shows without waiting for a mode change.
    ''' </summary>
    Public Sub AppendContextMenu(ByVal mnuItem As MenuItem)
        UserContextMenu.MenuItems.Add(mnuItem)
        Call AddContextMenu()

    End Sub
    ''' <summary>
    ''' Replaces the whole context menu on every call. Edit items are added only in Edit mode. User
    ''' items are added as clones, since a MenuItem can belong to only one menu.
    ''' </summary>
    Private Sub AddContextMenu()
        Dim mnui As MenuItem


        ContextMenu = New ContextMenu
        'If we are  displaying in the designer, add the additional choices
        'to the context menu that we usually use at design time
        If m_mode = Operation_Mode.Edit Then
            Dim mnuDelete As MenuItem
            Dim mnuBringToFront As MenuItem
            Dim mnuSendToBack As MenuItem
            Dim mnuResize As MenuItem
            mnuDelete = ContextMenu.MenuItems.Add("Delete")
            ContextMenu.MenuItems.Add("-")
            mnuBringToFront = ContextMenu.MenuItems.Add("Bring To Front")
            mnuSendToBack = ContextMenu.MenuItems.Add("Send To Back")
            ContextMenu.MenuItems.Add("-")
            mnuResize = ContextMenu.MenuItems.Add("Resize")

            AddHandler mnuDelete.Click, AddressOf mnuDelete_Click
            AddHandler mnuBringToFront.Click, AddressOf mnuBringToFront_Click
            AddHandler mnuSendToBack.Click, AddressOf mnuSendToBack_Click
            AddHandler mnuResize.Click, AddressOf mnuResize_Click

        End If
        If Not (Me.m_UserContextMenu Is Nothing) And m_UserContextMenu.MenuItems.Count > 0 Then
            ' The separator appears only when edit items come before the user items.
            If ContextMenu.MenuItems.Count > 0 Then
                ContextMenu.MenuItems.Add("-")
            End If

            For Each mnui In m_UserContextMenu.MenuItems


                ContextMenu.MenuItems.Add(mnui.CloneMenu())

            Next

        End If


    End Sub
    ''' <summary>
    ''' Removes the control from its parent and disposes it, so the instance must not be used
    ''' afterwards.
    ''' </summary>
    Public Sub mnuDelete_Click(ByVal Sender As Object, ByVal e As EventArgs)

        Me.Parent.Controls.Remove(Me)
        Me.Dispose()
    End Sub

    Public Sub mnuBringToFront_Click(ByVal SEnder As Object, ByVal e As EventArgs)

        Me.BringToFront()
    End Sub

    Public Sub mnuSendToBack_Click(ByVal sender As Object, ByVal e As EventArgs)

        Me.SendToBack()
    End Sub

    Public Sub mnuResize_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' The current mode is pushed before it changes, so the left click that ends resizing can
        ' pop it back.
        m_prevModes.Push(mode)
        'set the mode to resize
        tmrResize.Interval = 100
        ' The timer polls the mouse every 100 ms and resizes the control on each tick.
        tmrResize.Start()

        mode = Operation_Mode.Resize
        ' A full rectangle replaces the shaped region so the whole area stays visible while
        ' sizing.
        Me.Region = New Region(New Rectangle(0, 0, Me.Width, Me.Height))

    End Sub

    ' The 3 modes in which a workstation can be used
    Enum Operation_Mode
        Normal = 0
        Edit = 1
        Resize = 2
    End Enum

    Private m_mode As Operation_Mode

    ''' <summary>
    ''' Each set resets the cursor and rebuilds the context menu, even when the value is unchanged.
    ''' </summary>
    Public Property mode() As Operation_Mode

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
            Call AddContextMenu()
        End Set
    End Property

    ' A workstation can be resized by first picking it up with the mouse in Edit mode, choosing 
    ' "resize" from the context menu and then dragging the mouse while holding down the left button.
    ' In resize mode a region of 5x5 is drawn in the lower right corner of the workstation and the
    ' size of this region expands with the movements of the mouse to give the illusion of resizing
    ' When the mouse is left-clicked the workstation goes back to Edit mode


    Private m_prevModes As New Stack

    ''' <summary>
    ''' Client coordinates of the last left mouse down, stored before any drag starts.
    ''' </summary>
    Public m_LeftMouseDownPos As New Point

    ' The only purpose of the following lines is to provide the double-click event for this 
    ' control.
    Public Event DoubleClick(ByVal Sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Two mouse downs of any button within 300 ms raise DoubleClick and return True. Otherwise the
    ''' time is stored and False is returned. The stored time starts at the earliest Date, so the
    ''' first click never qualifies. Example: clicks at 0, 250 and 400 ms give two double clicks,
    ''' because each double click also resets the stored time.
    ''' </summary>
    Private Function IsDoubleClick() As Boolean

        Static InitialClick As Date

        Dim DoubleClickTime As New TimeSpan(0, 0, 0, 0, 300)

        If DoubleClickTime > Now.Subtract(InitialClick) Then

            InitialClick = Now

            RaiseEvent DoubleClick(Me, Nothing)

            Return True

        End If

        InitialClick = Now

    End Function

    Private Sub PWorkstation_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown

        ' A double click consumes the mouse down, so it neither drags nor ends a resize.
        If IsDoubleClick() Then Exit Sub ' The purpose of this one line is to change .Forms.Control without double-click event

        'if left button is pressed, then resize
        If e.Button = MouseButtons.Left And mode = Operation_Mode.Resize Then
            ' A left click in Resize mode ends resizing. The timer stops, the previous mode is
            ' restored, and the image is rescaled to the final size.
            ' stop calling the timer objects tick event at some interval
            tmrResize.Stop()
            'restore the previous mode



            mode = m_prevModes.Pop


            ' Needs m_origBackgroundImage to be set.
            m_keepOrigImage = True
            Me.BackgroundImage = m_origBackgroundImage.GetThumbnailImage(Me.Width, Me.Height, Nothing, IntPtr.Zero)

            SetRegionToBackgroundImage(True)

            Exit Sub

        End If

        ' continue with the normal mouse down event for this usercontrol
        If e.Button = MouseButtons.Left Then


            ' Stored before DoDragDrop, which does not return until the drag ends.
            m_LeftMouseDownPos.X = e.X

            m_LeftMouseDownPos.Y = e.Y

            ' On a PCanvas the control moves only outside Normal mode. Anywhere else, such as a
            ' toolbox, dragging offers a copy of itself.
            If TypeOf Me.Parent Is PCanvas Then
                'allow to change location only if we
                'are in Edit mode

                If mode <> Operation_Mode.Normal Then
                    Me.DoDragDrop(Me, DragDropEffects.Move)
                End If
            Else
                'if this object is in the toolbox, then we can drag
                'and copy this machine to the canvas
                Me.DoDragDrop(Me, DragDropEffects.Copy)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Placing the control on a PCanvas switches it to Edit mode. Leaving one removes its menu but
    ''' keeps the mode.
    ''' </summary>
    Private Sub PWorkstation_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        'he is in the canvas
        'in this case we would change the mode and regenerate his context menu
        If TypeOf Me.Parent Is PCanvas Then
            Me.mode = Operation_Mode.Edit
            Me.AddContextMenu()
        Else
            Me.ContextMenu = Nothing
        End If
    End Sub

    'implements a copy of the machine with the same control
    Public Function Copy() As PWorkstation
        ' The copy gets the image, size, shape flag and user menu items, but not the name,
        ' location, string properties or mode. Its shown menu stays empty until AddContextMenu
        ' runs again, for example when it is placed on a PCanvas.
        Dim workstationCopy As New PWorkstation
        ' The same Image object is shared, and this assignment makes it the copy's original image
        ' and region source.
        workstationCopy.BackgroundImage = Me.BackgroundImage
        workstationCopy.Size = Me.Size
        workstationCopy.AllowIrregularShape = Me.AllowIrregularShape

        'Copy the user context menu

        If Not (m_UserContextMenu Is Nothing) Then
            Dim mnui As MenuItem
            workstationCopy.m_UserContextMenu = New ContextMenu
            For Each mnui In Me.m_UserContextMenu.MenuItems
                workstationCopy.m_UserContextMenu.MenuItems.Add(mnui.CloneMenu())
            Next
        End If
        Return workstationCopy
    End Function

    ' Implements a serilization interface to save the object in 
    ' binary form in Strem
    Public Function Serialize(ByRef output As Stream) As Stream
        ' Writes only a CDataToPersist. The stream is left positioned after it and is returned.
        Dim formatter As New BinaryFormatter

        ' Create a struct variable to copy the data to be persisted
        Dim DTP As New CDataToPersist

        DTP.Name = Me.Name
        DTP.Location = Me.Location
        DTP.Size = Me.Size
        DTP.TabIndex = Me.TabIndex
        DTP.StringProperties = m_properties
        DTP.AllowIrregularShape = m_AllowIrregularShape
        formatter.Serialize(output, DTP)

        Return output


    End Function

    'Loads this workstation from the stream and returns it
    Public Function Deserialize(ByVal input As Stream) As PWorkstation
        Dim formatter As New BinaryFormatter
        ' The binder rejects any type outside its list.
        formatter.Binder = New PersistedDataBinder
        ' Holds the persisted data read from the stream
        Dim DTP As CDataToPersist
        ' A stream whose root is a different allowed type fails here with an InvalidCastException.
        DTP = formatter.Deserialize(input)
        Me.Name = DTP.Name
        Me.Location = DTP.Location
        Me.Size = DTP.Size
        Me.TabIndex = DTP.TabIndex
        ' Replaces the whole property collection with the loaded one.
        m_properties = DTP.StringProperties
        m_AllowIrregularShape = DTP.AllowIrregularShape
        Dim img As Image
        ' Size is restored first so the thumbnail matches it. m_origBackgroundImage must already
        ' be set, so this loads into an existing control rather than building one.
        img = m_origBackgroundImage.GetThumbnailImage(Me.Width, Me.Height, Nothing, IntPtr.Zero)
        m_keepOrigImage = True
        Me.BackgroundImage = img

        Return Me
    End Function

    ''' <summary>
    ''' A shaped region is built only when Flag and AllowIrregularShape are both True. Otherwise the
    ''' region is the full client rectangle.
    ''' </summary>
    Public Function SetRegionToBackgroundImage(ByVal Flag As Boolean)

        If Flag And m_AllowIrregularShape = True Then
            Me.Region = Nothing
            Try
                Me.Region = ModGeneral.MakeRegion(Me.BackgroundImage)
            Catch ex As OverflowException
                ' An overflow turns irregular shapes off for this instance, and Serialize saves
                ' that state.
                AllowIrregularShape = False
                Me.Region = New System.Drawing.Region(New Rectangle(0, 0, Me.Width, Me.Height))

            End Try

        Else

            Me.Region = New System.Drawing.Region(New Rectangle(0, 0, Me.Width, Me.Height))
        End If
    End Function

    ''' <summary>
    ''' Keys compare case-insensitively by default.
    ''' </summary>
    Private m_properties As System.Collections.Specialized.NameValueCollection = New System.Collections.Specialized.NameValueCollection

    Public Function SetStringProperty(ByVal name As String, ByVal value As String)
        ' Set replaces any earlier value, so each name holds one value.
        m_properties.Set(name, value)


    End Function

    Public Function GetStringProperty(ByVal name As String) As String
        ' Returns Nothing for a name that was never set.
        Return m_properties.Item(name)

    End Function

    Public Property AllowIrregularShape() As Boolean
        Get
            Return m_AllowIrregularShape
        End Get
        Set(ByVal Value As Boolean)
            m_AllowIrregularShape = Value
        End Set
    End Property

#Region "Contextmenu"
    'hide the context menu in the design environment


    <Browsable(False)> Public Overrides Property ContextMenu() As ContextMenu
        Set(ByVal Value As ContextMenu)
            MyBase.ContextMenu = Value
            Exit Property
        End Set
        Get
            Return MyBase.ContextMenu
        End Get

    End Property
#End Region

    ''' <summary>
    ''' The image set by the designer becomes the original for later resizing and tinting.
    ''' </summary>
    Private Sub PWorkstation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'read the original image into the first 
        'The first graphic image after desiging the 
        'machine is read into the original back ground image
        'this can be used later to resize and reconfigure the 
        'background color
        Me.m_origBackgroundImage = Me.BackgroundImage
        SetRegionToBackgroundImage(True)
    End Sub

    ' Set the background image
    Private Sub PWorkstation_BackgroundImageChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackgroundImageChanged
        ' An image set from outside becomes the new original. Thumbnails and tinted images made
        ' from it leave it as it is, so each resize or ShiftColor starts again from it.
        If m_keepOrigImage Then m_keepOrigImage = False Else Me.m_origBackgroundImage = Me.BackgroundImage
        Me.SetRegionToBackgroundImage(True)

    End Sub

    ''' <summary>
    ''' The extra 5 pixels keep the cursor inside the control so the click that ends resizing
    ''' reaches it. Example: Left 100 with the cursor at X 250 in the parent gives a width of 155.
    ''' Nothing happens without a parent.
    ''' </summary>
    Private Sub tmrResize_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrResize.Tick
        'Resize the control
        Dim parentControl As Control

        If Not Me.Parent Is Nothing Then

            parentControl = Me.Parent

            Me.Width = parentControl.PointToClient(MousePosition).X - Me.Left + 5

            Me.Height = parentControl.PointToClient(MousePosition).Y - Me.Top + 5

            Me.Region = New Region(New Rectangle(0, 0, Me.Width + 5, Me.Height + 5))
        End If
    End Sub

    ''' <summary>
    ''' Holds the pixels from before the last ShiftColor, sized one larger in each dimension than
    ''' that image.
    ''' </summary>
    Private m_ImgLastColor(,) As Color = New Color(0, 0) {}

#Region "Class Methods"

    ''' <summary>
    ''' Restores the pixels saved by the last ShiftColor. If the image is larger than the saved
    ''' array, an IndexOutOfRangeException ends the loop before the image is assigned, so the
    ''' display is unchanged. This includes a call before any ShiftColor on an image larger than
    ''' 1x1.
    ''' </summary>
    Public Function RestoreLastColor()

        ' A blank image of the size shown, since every pixel is set from the saved colours.
        Dim img As Bitmap = New Bitmap(Me.BackgroundImage.Width, Me.BackgroundImage.Height)

        Try


            Dim x, y As Integer

            For x = 0 To img.Width - 1
                For y = 0 To img.Height - 1

                    img.SetPixel(x, y, m_ImgLastColor(x, y))

                Next

            Next

            m_keepOrigImage = True
            Me.BackgroundImage = img
            Me.Refresh()

        Catch ex As IndexOutOfRangeException

        End Try

    End Function

#End Region

#Region "Public Interface"


    ''' <summary>
    ''' Adds each offset to its channel of every pixel and clamps the result to 0..255. Always
    ''' returns 0. Example: red 200 becomes 255 with red +80, and 0 with red -250.
    ''' </summary>
    Public Function ShiftColor(Optional ByVal alpha As Integer = 0, Optional ByVal red As Integer = 0, Optional ByVal green As Integer = 0, Optional ByVal blue As Integer = 0) As Integer
        '' This function modifies the background Image to the appropriate color

        '' Reference the Image on which we are working

        Dim img As Bitmap
        img = New Bitmap(m_origBackgroundImage, Me.BackgroundImage.Size)

        '' Declare the necessary variables

        Dim x, y As Integer
        Dim clr, clrLast As Color

        Dim NewRed, NewGreen, NewBlue, NewAlpha As Integer

        '' Resize the Color Storage array
        ReDim m_ImgLastColor(0 To img.Width, 0 To img.Height)

        '' Loop through and access each pixel
        For x = 0 To img.Width - 1
            For y = 0 To img.Height - 1

                clrLast = img.GetPixel(x, y)

                NewAlpha = clrLast.A + alpha
                NewRed = clrLast.R + red
                NewGreen = clrLast.G + green
                NewBlue = clrLast.B + blue

                ' The unchanged pixel is saved for RestoreLastColor.
                m_ImgLastColor(x, y) = clrLast

                If NewAlpha < 0 Then NewAlpha = 0
                If NewAlpha > 255 Then NewAlpha = 255

                If NewRed < 0 Then NewRed = 0
                If NewRed > 255 Then NewRed = 255

                If NewGreen < 0 Then NewGreen = 0
                If NewGreen > 255 Then NewGreen = 255

                If NewBlue < 0 Then NewBlue = 0
                If NewBlue > 255 Then NewBlue = 255

                clr = Color.FromArgb(NewAlpha, NewRed, NewGreen, NewBlue)
                img.SetPixel(x, y, clr)

            Next
        Next



        ' This assignment rebuilds the region and keeps the original.
        m_keepOrigImage = True
        Me.BackgroundImage = img
        Me.Refresh()

        Return 0

    End Function

    ''' <summary>
    ''' Point is a structure, so callers get a copy of the stored position.
    ''' </summary>
    Public Function getLeftMouseDownPos() As Point
        Return m_LeftMouseDownPos
    End Function

#End Region


End Class

''' <summary>
''' Typed list of PWorkstation controls. Clearing it also removes its members from a PCanvas.
''' </summary>
Public Class WorkStationCollection
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As PWorkstation
        Get
            Return CType(MyBase.List(index), PWorkstation)
        End Get
        Set(ByVal Value As PWorkstation)
            MyBase.List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear search that returns the first control with that Name, or Nothing. The setter replaces
    ''' only the first match and does nothing when no name matches or Value is Nothing.
    ''' </summary>
    Default Public Property Item(ByVal _name As String) As PWorkstation
        Get
            Dim r As Object
            For Each r In MyBase.List
                If CType(r, PWorkstation).Name = _name Then
                    Return r
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As PWorkstation)
            Dim i As Integer = 0
            For Each r As Object In MyBase.List
                If CType(r, PWorkstation).Name = _name Then
                    If Not Value Is Nothing Then MyBase.List(i) = Value
                    Exit For
                End If
                i = i + 1
            Next
        End Set
    End Property


    Public Overloads Function Add(ByVal value As PWorkstation) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Overloads Function IndexOf(ByVal value As PWorkstation) As Integer
        Return MyBase.List.IndexOf(value)
    End Function


    Public Overloads Sub Insert(ByVal index As Integer, ByVal value As PWorkstation)
        MyBase.List.Insert(index, value)
    End Sub


    Public Overloads Sub Remove(ByVal value As PWorkstation)
        MyBase.List.Remove(value)
    End Sub

    Public Overloads Function Contains(ByVal value As PWorkstation) As Boolean
        Return MyBase.List.Contains(value)
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is PWorkstation Then
            Throw New ArgumentException("value must be of type PWorkstation.", "value")
        End If
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is PWorkstation Then
            Throw New ArgumentException("value must be of type PWorkstation.", "value")
        End If
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        If Not TypeOf oldValue Is PWorkstation Then
            Throw New ArgumentException("newValue must be of type PWorkstation.", "newValue")
        End If
    End Sub

    ''' <summary>
    ''' Runs for add, insert, remove and set, so anything that is not a PWorkstation, including
    ''' Nothing, throws.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not TypeOf value Is PWorkstation Then
            Throw New ArgumentException("value must be of type PWorkstation.")
        End If
    End Sub

    ''' <summary>
    ''' Runs before the list is emptied, so the loop still sees every member. Removing the controls
    ''' from the canvas does not dispose them.
    ''' </summary>
    Protected Overrides Sub OnClear()
        MyBase.OnClear()
        Dim temp As PWorkstation
        'remove all elements from the canvas also
        Dim workstationsToRemove As New WorkStationCollection
        For Each temp In Me
            If TypeOf temp.Parent Is PCanvas Then
                'shouldn't remove it here itself since it modifies the base collection itself
                workstationsToRemove.Add(temp)
            End If
        Next
        For Each temp In workstationsToRemove
            CType(temp.Parent, PCanvas).Controls.Remove(temp)
        Next
    End Sub
End Class

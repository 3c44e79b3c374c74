''' <summary>
''' Keeps a list of PTextBox controls on top of CollectionBase, with typed access by position or by
''' Name. The OnInsert, OnRemove and OnValidate hooks throw ArgumentException when anything other
''' than a PTextBox reaches the inner list, so items read back can be cast to PTextBox. Clearing the
''' collection also takes each text box that sits on a PCanvas off that canvas.
''' </summary>
Public Class TextBoxCollection
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub


    Default Public Property Item(ByVal index As Integer) As PTextBox
        Get
            Return CType(MyBase.List(index), PTextBox)
        End Get
        Set(ByVal Value As PTextBox)
            MyBase.List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Linear search by Name: when two boxes share a name, the first in list order is returned, and
    ''' Nothing comes back when none matches.
    ''' </summary>
    Default Public Property Item(ByVal _name As String) As PTextBox
        Get
            Dim r As Object
            For Each r In MyBase.List
                If CType(r, PTextBox).Name = _name Then
                    Return r
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As PTextBox)
            ' i tracks the position of r so the matching entry can be replaced in place; a Nothing
            ' value or an unknown name leaves the list unchanged.
            Dim i As Integer = 0
            For Each r As Object In MyBase.List
                If CType(r, PTextBox).Name = _name Then
                    If Not Value Is Nothing Then MyBase.List(i) = Value
                    Exit For
                End If
                i = i + 1
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the zero-based position the inner list gave the new item, for example 0 for the
    ''' first text box added to an empty collection.
    ''' </summary>
    Public Overloads Function Add(ByVal value As PTextBox) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Overloads Function IndexOf(ByVal value As PTextBox) As Integer
        Return MyBase.List.IndexOf(value)
    End Function


    Public Overloads Sub Insert(ByVal index As Integer, ByVal value As PTextBox)
        MyBase.List.Insert(index, value)
    End Sub

    Public Overloads Sub Remove(ByVal value As PTextBox)
        MyBase.List.Remove(value)
    End Sub

    Public Overloads Function Contains(ByVal value As PTextBox) As Boolean
        Return MyBase.List.Contains(value)
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is PTextBox Then
            Throw New ArgumentException("value must be of type PTextBox.", "value")
        End If
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is PTextBox Then
            Throw New ArgumentException("value must be of type PTextBox.", "value")
        End If
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        If Not TypeOf oldValue Is PTextBox Then
            Throw New ArgumentException("newValue must be of type PTextBox.", "newValue")
        End If
    End Sub

    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not TypeOf value Is PTextBox Then
            Throw New ArgumentException("value must be of type PTextBox.")
        End If
    End Sub

    Protected Overrides Sub OnClear()
        ' CollectionBase calls OnClear before it empties its inner list, so the loop below still
        ' sees every text box.
        MyBase.OnClear()
        Dim temp As PTextBox
        'remove all elements from the canvas also
        Dim cTextBoxesRemove As New TextBoxCollection
        For Each temp In Me
            If TypeOf temp.Parent Is PCanvas Then
                'shouldn't remove it here itself since it modifies the base collection itself
                cTextBoxesRemove.Add(temp)
            End If
        Next
        For Each temp In cTextBoxesRemove
            CType(temp.Parent, PCanvas).Controls.Remove(temp)
        Next
    End Sub
End Class

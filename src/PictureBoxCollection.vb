' A typed CollectionBase of PPictureBox controls that supports lookup by index or by Name. Its
' validation hooks throw ArgumentException for any value that is not a PPictureBox, and clearing
' it also removes its members from any PCanvas that holds them. PCanvas keeps one of these in step
' with its own Controls.
Option Explicit On
Imports System.Collections
Imports System.Windows.Forms

Public Class PictureBoxCollection
    Inherits System.Collections.CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Default Property Item(ByVal index As Integer) As PPictureBox
        Get
            Return CType(List(index), PPictureBox)
        End Get
        Set(ByVal Value As PPictureBox)
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first picture box whose Name matches, or Nothing when none does.
    ''' </summary>
    Public Default Property Item(ByVal _name As String) As PPictureBox
        Get
            For Each c As PPictureBox In List
                If c.Name = _name Then
                    Return c
                End If
            Next
        End Get
        Set(ByVal Value As PPictureBox)
            ' Replaces the first picture box with a matching Name in place; when no name matches,
            ' nothing changes.
            Dim i As Integer = 0
            For Each c As PPictureBox In List
                If c.Name = _name Then
                    List(i) = Value
                    Exit For
                End If
                i = i + 1
            Next
        End Set
    End Property

    Public Function Add(ByVal value As PPictureBox) As Integer
        Return (List.Add(value))
    End Function

    Public Function IndexOf(ByVal value As PPictureBox) As Integer
        Return (List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As PPictureBox)
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As PPictureBox)
        List.Remove(value)
    End Sub


    Public Function Contains(ByVal value As PPictureBox) As Boolean
        Return List.Contains(value)
    End Function

    ''' <summary>
    ''' CollectionBase calls these hooks before it changes its list, so a throw here leaves the list
    ''' untouched.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        If Not (TypeOf value Is PPictureBox) Then
            Throw New ArgumentException("value must be of type pPicturebox.", "value")
        End If
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If Not (TypeOf value Is PPictureBox) Then
            Throw New ArgumentException("value must be of type pPicturebox.", "value")
        End If
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        If Not (TypeOf oldValue Is PPictureBox) Then
            Throw New ArgumentException("newValue must be of type pPicturebox.", "newValue")
        End If
    End Sub

    ''' <summary>
    ''' OnValidate runs for inserts, removals and sets, so values that are not PPictureBox are
    ''' refused even through the untyped IList interface.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not (TypeOf value Is PPictureBox) Then
            Throw New ArgumentException("value must be of type pPicturebox.")
        End If
    End Sub

    ''' <summary>
    ''' CollectionBase calls OnClear before emptying its list, so the members are still present to
    ''' walk.
    ''' </summary>
    Protected Overrides Sub OnClear()
        MyBase.OnClear()
        Dim p As PPictureBox
        ' Candidates are gathered into a separate collection first, because removing one from a
        ' canvas raises its ControlRemoved handler, which removes it from the canvas's own
        ' collection, and that could be this one while it is being walked.
        Dim remove As New PictureBoxCollection
        For Each p In Me
            If TypeOf p.Parent Is PCanvas Then
                remove.Add(p)
            End If
        Next

        For Each p In remove
            CType(p.Parent, PCanvas).Controls.Remove(p)
        Next
    End Sub

End Class

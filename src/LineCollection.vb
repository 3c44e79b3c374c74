''' <summary>
''' Typed list of PLine controls. Clearing it also removes its members from a PCanvas.
''' </summary>
Public Class LineCollection
    Inherits System.Collections.CollectionBase

    Default Public Property Item(ByVal index As Integer) As PLine
        Get
            Return CType(MyBase.List(index), PLine)
        End Get
        Set(ByVal Value As PLine)
            MyBase.List(index) = Value
        End Set
    End Property

    Public Overloads Function Add(ByVal value As PLine) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Overloads Sub Remove(ByVal value As PLine)
        MyBase.List.Remove(value)
    End Sub

    ''' <summary>
    ''' CollectionBase calls this before emptying the list, so every member is still visible here.
    ''' The removed lines leave their canvas but are not disposed.
    ''' </summary>
    Protected Overrides Sub OnClear()
        MyBase.OnClear()
        Dim temp As PLine
        'remove all elements from the canvas also
        Dim linesToRemove As New LineCollection
        For Each temp In Me
            If TypeOf temp.Parent Is PCanvas Then
                'shouldn't remove it here itself since it modifies the base collection itself
                linesToRemove.Add(temp)
            End If
        Next
        For Each temp In linesToRemove
            CType(temp.Parent, PCanvas).Controls.Remove(temp)
        Next
    End Sub
End Class

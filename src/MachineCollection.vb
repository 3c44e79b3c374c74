''' <summary>
''' Typed list of PMachine controls. Clearing it also removes its members from a PCanvas.
''' </summary>
Public Class MachineCollection
    Inherits System.Collections.CollectionBase

    Default Public Property Item(ByVal index As Integer) As PMachine
        Get
            Return CType(MyBase.List(index), PMachine)
        End Get
        Set(ByVal Value As PMachine)
            MyBase.List(index) = Value
        End Set
    End Property

    Public Overloads Function Add(ByVal value As PMachine) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Overloads Sub Remove(ByVal value As PMachine)
        MyBase.List.Remove(value)
    End Sub

    ''' <summary>
    ''' CollectionBase calls this before emptying the list, so every member is still visible here.
    ''' The removed machines leave their canvas but are not disposed.
    ''' </summary>
    Protected Overrides Sub OnClear()
        MyBase.OnClear()
        Dim temp As PMachine
        'remove all elements from the canvas also
        Dim machinesToRemove As New MachineCollection
        For Each temp In Me
            If TypeOf temp.Parent Is PCanvas Then
                'shouldn't remove it here itself since it modifies the base collection itself
                machinesToRemove.Add(temp)
            End If
        Next
        For Each temp In machinesToRemove
            CType(temp.Parent, PCanvas).Controls.Remove(temp)
        Next
    End Sub
End Class

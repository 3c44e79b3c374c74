Partial Class PLine
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    ' Dispose of the object
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PLine))
        '
        'PLine
        '
        Me.Name = "PLine"
        Me.Size = New System.Drawing.Size(56, 24)
    End Sub

End Class

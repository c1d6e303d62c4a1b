Partial Class MSNPopUpAlert2Ctl
    Inherits System.Windows.Forms.Control

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackColor = System.Drawing.Color.RoyalBlue
        Me.Size = New System.Drawing.Size(176, 120)
    End Sub

End Class

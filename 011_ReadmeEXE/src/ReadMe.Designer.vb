Partial Public Class ReadMe
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(136, 0)
        Me.ControlBox = False
        Me.Enabled = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ReadMe"
        Me.Text = "CAS/Tester Readme"
    End Sub
End Class

Partial Class ControlSample_Before
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'MainButton
        '
        Me.MainButton.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.MainButton.Name = "MainButton"
        Me.MainButton.Size = New System.Drawing.Size(150, 150)
        Me.MainButton.TabIndex = 0
        Me.MainButton.Text = "Change Form Name"
        '
        'ControlSample_Before
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.MainButton})
        Me.Name = "ControlSample_Before"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainButton As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlSample_After
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MainButton As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'MainButton
        '
        Me.MainButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.MainButton.Name = "MainButton"
        Me.MainButton.Size = New System.Drawing.Size(150, 150)
        Me.MainButton.TabIndex = 0
        Me.MainButton.Text = "Change Form Name"
        '
        'ControlSample_After
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.MainButton})
        Me.Name = "ControlSample_After"
        Me.ResumeLayout(False)

    End Sub

End Class

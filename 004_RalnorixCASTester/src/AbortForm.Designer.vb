Partial Class AbortForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblRunning As System.Windows.Forms.Label
    Friend WithEvents btnAbort As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblRunning = New System.Windows.Forms.Label
        Me.btnAbort = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblRunning
        '
        Me.lblRunning.Location = New System.Drawing.Point(12, 12)
        Me.lblRunning.Name = "lblRunning"
        Me.lblRunning.Size = New System.Drawing.Size(200, 20)
        Me.lblRunning.TabIndex = 0
        Me.lblRunning.Text = "CAS/Tester is running the tests."
        '
        'btnAbort
        '
        Me.btnAbort.Location = New System.Drawing.Point(75, 40)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(75, 23)
        Me.btnAbort.TabIndex = 1
        Me.btnAbort.Text = "Abort"
        '
        'AbortForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(224, 75)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.lblRunning)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AbortForm"
        Me.Text = "CAS/Tester"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class

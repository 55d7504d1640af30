Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TextAddress As System.Windows.Forms.TextBox
    Friend WithEvents TextTitle As System.Windows.Forms.TextBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ButtonFile As System.Windows.Forms.Button
    Friend WithEvents TextShell As System.Windows.Forms.TextBox
    Friend WithEvents ButtonThread As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.TextAddress = New System.Windows.Forms.TextBox
        Me.TextTitle = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Button2 = New System.Windows.Forms.Button
        Me.TextShell = New System.Windows.Forms.TextBox
        Me.ButtonFile = New System.Windows.Forms.Button
        Me.Button4 = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.ButtonThread = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Email address to send text to:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(256, 112)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 24)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Send Email"
        '
        'TextAddress
        '
        Me.TextAddress.Location = New System.Drawing.Point(24, 24)
        Me.TextAddress.Name = "TextAddress"
        Me.TextAddress.Size = New System.Drawing.Size(312, 20)
        Me.TextAddress.TabIndex = 2
        Me.TextAddress.Text = "address"
        '
        'TextTitle
        '
        Me.TextTitle.Location = New System.Drawing.Point(24, 80)
        Me.TextTitle.Name = "TextTitle"
        Me.TextTitle.Size = New System.Drawing.Size(312, 20)
        Me.TextTitle.TabIndex = 3
        Me.TextTitle.Text = "title"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(184, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Title of email message:"
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(256, 256)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(80, 24)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "Close"
        '
        'TextShell
        '
        Me.TextShell.Location = New System.Drawing.Point(24, 152)
        Me.TextShell.Name = "TextShell"
        Me.TextShell.Size = New System.Drawing.Size(280, 20)
        Me.TextShell.TabIndex = 6
        Me.TextShell.Text = "I:\Src\TestForm1\bin\ShellTest.exe"
        '
        'ButtonFile
        '
        Me.ButtonFile.Location = New System.Drawing.Point(304, 152)
        Me.ButtonFile.Name = "ButtonFile"
        Me.ButtonFile.Size = New System.Drawing.Size(32, 24)
        Me.ButtonFile.TabIndex = 7
        Me.ButtonFile.Text = "..."
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(32, 184)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(120, 24)
        Me.Button4.TabIndex = 8
        Me.Button4.Text = "Launch Application"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 136)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(160, 16)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Path of application to launch:"
        '
        'ButtonThread
        '
        Me.ButtonThread.Location = New System.Drawing.Point(32, 240)
        Me.ButtonThread.Name = "ButtonThread"
        Me.ButtonThread.Size = New System.Drawing.Size(120, 32)
        Me.ButtonThread.TabIndex = 10
        Me.ButtonThread.Text = "Start New Thread"
        '
        'Form2
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(348, 297)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ButtonThread, Me.Label3, Me.Button4, Me.ButtonFile, Me.TextShell, Me.TextTitle, Me.Button2, Me.Label2, Me.TextAddress, Me.Button1, Me.Label1})
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(360, 416)
        Me.MinimumSize = New System.Drawing.Size(360, 216)
        Me.Name = "Form2"
        Me.ShowInTaskbar = False
        Me.Text = "Test Subform for CAS\Tester"
        Me.ResumeLayout(False)

    End Sub

End Class

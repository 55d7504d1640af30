Partial Public Class Calculate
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
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ButtonCalculate = New System.Windows.Forms.Button()
        Me.TextPrincipal = New System.Windows.Forms.TextBox()
        Me.TextInterest = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ButtonInternet = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ComboYears = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextOutput = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ButtonCalculate
        '
        Me.ButtonCalculate.Location = New System.Drawing.Point(104, 232)
        Me.ButtonCalculate.Name = "ButtonCalculate"
        Me.ButtonCalculate.Size = New System.Drawing.Size(168, 40)
        Me.ButtonCalculate.TabIndex = 0
        Me.ButtonCalculate.Text = "Calculate"
        '
        'TextPrincipal
        '
        Me.TextPrincipal.Location = New System.Drawing.Point(40, 56)
        Me.TextPrincipal.Name = "TextPrincipal"
        Me.TextPrincipal.TabIndex = 1
        Me.TextPrincipal.Text = ""
        '
        'TextInterest
        '
        Me.TextInterest.Location = New System.Drawing.Point(40, 120)
        Me.TextInterest.Name = "TextInterest"
        Me.TextInterest.TabIndex = 2
        Me.TextInterest.Text = ""
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(40, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Loan Principal"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(40, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(160, 16)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Annual Interest Rate"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(40, 176)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(152, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Length of Loan"
        '
        'ButtonInternet
        '
        Me.ButtonInternet.Location = New System.Drawing.Point(192, 112)
        Me.ButtonInternet.Name = "ButtonInternet"
        Me.ButtonInternet.Size = New System.Drawing.Size(160, 32)
        Me.ButtonInternet.TabIndex = 7
        Me.ButtonInternet.Text = "Get Current Rate from Server"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(24, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(16, 23)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "$"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(144, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(16, 23)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "%"
        '
        'ComboYears
        '
        Me.ComboYears.Items.AddRange(New Object() {"40", "30", "25", "20", "15", "10", "5", "1"})
        Me.ComboYears.Location = New System.Drawing.Point(40, 192)
        Me.ComboYears.Name = "ComboYears"
        Me.ComboYears.Size = New System.Drawing.Size(104, 21)
        Me.ComboYears.TabIndex = 10
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(152, 192)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(152, 23)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Years"
        '
        'TextOutput
        '
        Me.TextOutput.Location = New System.Drawing.Point(38, 288)
        Me.TextOutput.Multiline = True
        Me.TextOutput.Name = "TextOutput"
        Me.TextOutput.Size = New System.Drawing.Size(304, 48)
        Me.TextOutput.TabIndex = 12
        Me.TextOutput.Text = ""
        '
        'PictureBox1
        '
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox1.Location = New System.Drawing.Point(34, 360)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(312, 112)
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(32, 344)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(328, 16)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Amortization Table (principal left as loan is paid off)"
        '
        'Calculate
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(380, 481)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label7, Me.PictureBox1, Me.TextOutput, Me.TextPrincipal, Me.Label6, Me.ComboYears, Me.Label5, Me.Label4, Me.ButtonInternet, Me.Label3, Me.Label2, Me.Label1, Me.TextInterest, Me.ButtonCalculate})
        Me.Name = "Calculate"
        Me.Text = "Interest Calculator"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextOutput As System.Windows.Forms.TextBox
    Friend WithEvents ButtonCalculate As System.Windows.Forms.Button
    Friend WithEvents TextPrincipal As System.Windows.Forms.TextBox
    Friend WithEvents TextInterest As System.Windows.Forms.TextBox
    Friend WithEvents ButtonInternet As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ComboYears As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

End Class

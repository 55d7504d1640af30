Option Strict On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CASTesterLauncher
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpAssembly = New System.Windows.Forms.GroupBox
        Me.cboAssembly = New System.Windows.Forms.ComboBox
        Me.btnBrowseAssembly = New System.Windows.Forms.Button
        Me.grpTestMethod = New System.Windows.Forms.GroupBox
        Me.rdoClass = New System.Windows.Forms.RadioButton
        Me.txtClassName = New System.Windows.Forms.TextBox
        Me.rdoScript = New System.Windows.Forms.RadioButton
        Me.cboTestScript = New System.Windows.Forms.ComboBox
        Me.btnBrowseScript = New System.Windows.Forms.Button
        Me.grpRun = New System.Windows.Forms.GroupBox
        Me.rdoAllTests = New System.Windows.Forms.RadioButton
        Me.rdoSingleTest = New System.Windows.Forms.RadioButton
        Me.cboTestName = New System.Windows.Forms.ComboBox
        Me.grpOptions = New System.Windows.Forms.GroupBox
        Me.chkAllowAbort = New System.Windows.Forms.CheckBox
        Me.chkNewWindow = New System.Windows.Forms.CheckBox
        Me.chkAlternateXslt = New System.Windows.Forms.CheckBox
        Me.cboXslt = New System.Windows.Forms.ComboBox
        Me.btnBrowseXslt = New System.Windows.Forms.Button
        Me.lblDelayStart = New System.Windows.Forms.Label
        Me.txtDelayStart = New System.Windows.Forms.TextBox
        Me.lblCompletion = New System.Windows.Forms.Label
        Me.txtCompletion = New System.Windows.Forms.TextBox
        Me.lblCommandLine = New System.Windows.Forms.Label
        Me.txtCommandLine = New System.Windows.Forms.TextBox
        Me.btnRun = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.dlgOpenFile = New System.Windows.Forms.OpenFileDialog
        Me.grpAssembly.SuspendLayout()
        Me.grpTestMethod.SuspendLayout()
        Me.grpRun.SuspendLayout()
        Me.grpOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpAssembly
        '
        Me.grpAssembly.Controls.Add(Me.cboAssembly)
        Me.grpAssembly.Controls.Add(Me.btnBrowseAssembly)
        Me.grpAssembly.Location = New System.Drawing.Point(8, 8)
        Me.grpAssembly.Name = "grpAssembly"
        Me.grpAssembly.Size = New System.Drawing.Size(480, 52)
        Me.grpAssembly.TabIndex = 0
        Me.grpAssembly.TabStop = False
        Me.grpAssembly.Text = "Assembly to test"
        '
        'cboAssembly
        '
        Me.cboAssembly.Location = New System.Drawing.Point(10, 20)
        Me.cboAssembly.Name = "cboAssembly"
        Me.cboAssembly.Size = New System.Drawing.Size(420, 21)
        Me.cboAssembly.TabIndex = 0
        '
        'btnBrowseAssembly
        '
        Me.btnBrowseAssembly.Location = New System.Drawing.Point(438, 19)
        Me.btnBrowseAssembly.Name = "btnBrowseAssembly"
        Me.btnBrowseAssembly.Size = New System.Drawing.Size(32, 23)
        Me.btnBrowseAssembly.TabIndex = 1
        Me.btnBrowseAssembly.Text = "..."
        '
        'grpTestMethod
        '
        Me.grpTestMethod.Controls.Add(Me.rdoClass)
        Me.grpTestMethod.Controls.Add(Me.txtClassName)
        Me.grpTestMethod.Controls.Add(Me.rdoScript)
        Me.grpTestMethod.Controls.Add(Me.cboTestScript)
        Me.grpTestMethod.Controls.Add(Me.btnBrowseScript)
        Me.grpTestMethod.Location = New System.Drawing.Point(8, 66)
        Me.grpTestMethod.Name = "grpTestMethod"
        Me.grpTestMethod.Size = New System.Drawing.Size(480, 80)
        Me.grpTestMethod.TabIndex = 1
        Me.grpTestMethod.TabStop = False
        Me.grpTestMethod.Text = "Test method"
        '
        'rdoClass
        '
        Me.rdoClass.Location = New System.Drawing.Point(10, 20)
        Me.rdoClass.Name = "rdoClass"
        Me.rdoClass.Size = New System.Drawing.Size(90, 20)
        Me.rdoClass.TabIndex = 0
        Me.rdoClass.Text = "Class"
        '
        'txtClassName
        '
        Me.txtClassName.Location = New System.Drawing.Point(104, 20)
        Me.txtClassName.Name = "txtClassName"
        Me.txtClassName.Size = New System.Drawing.Size(326, 20)
        Me.txtClassName.TabIndex = 1
        '
        'rdoScript
        '
        Me.rdoScript.Location = New System.Drawing.Point(10, 48)
        Me.rdoScript.Name = "rdoScript"
        Me.rdoScript.Size = New System.Drawing.Size(90, 20)
        Me.rdoScript.TabIndex = 2
        Me.rdoScript.Text = "Test Script"
        '
        'cboTestScript
        '
        Me.cboTestScript.Location = New System.Drawing.Point(104, 48)
        Me.cboTestScript.Name = "cboTestScript"
        Me.cboTestScript.Size = New System.Drawing.Size(326, 21)
        Me.cboTestScript.TabIndex = 3
        '
        'btnBrowseScript
        '
        Me.btnBrowseScript.Location = New System.Drawing.Point(438, 47)
        Me.btnBrowseScript.Name = "btnBrowseScript"
        Me.btnBrowseScript.Size = New System.Drawing.Size(32, 23)
        Me.btnBrowseScript.TabIndex = 4
        Me.btnBrowseScript.Text = "..."
        '
        'grpRun
        '
        Me.grpRun.Controls.Add(Me.rdoAllTests)
        Me.grpRun.Controls.Add(Me.rdoSingleTest)
        Me.grpRun.Controls.Add(Me.cboTestName)
        Me.grpRun.Location = New System.Drawing.Point(8, 152)
        Me.grpRun.Name = "grpRun"
        Me.grpRun.Size = New System.Drawing.Size(480, 80)
        Me.grpRun.TabIndex = 2
        Me.grpRun.TabStop = False
        Me.grpRun.Text = "Run"
        '
        'rdoAllTests
        '
        Me.rdoAllTests.Location = New System.Drawing.Point(10, 20)
        Me.rdoAllTests.Name = "rdoAllTests"
        Me.rdoAllTests.Size = New System.Drawing.Size(90, 20)
        Me.rdoAllTests.TabIndex = 0
        Me.rdoAllTests.Text = "All tests"
        '
        'rdoSingleTest
        '
        Me.rdoSingleTest.Location = New System.Drawing.Point(10, 48)
        Me.rdoSingleTest.Name = "rdoSingleTest"
        Me.rdoSingleTest.Size = New System.Drawing.Size(90, 20)
        Me.rdoSingleTest.TabIndex = 1
        Me.rdoSingleTest.Text = "Single test"
        '
        'cboTestName
        '
        Me.cboTestName.Location = New System.Drawing.Point(104, 48)
        Me.cboTestName.Name = "cboTestName"
        Me.cboTestName.Size = New System.Drawing.Size(366, 21)
        Me.cboTestName.TabIndex = 2
        '
        'grpOptions
        '
        Me.grpOptions.Controls.Add(Me.chkAllowAbort)
        Me.grpOptions.Controls.Add(Me.chkNewWindow)
        Me.grpOptions.Controls.Add(Me.chkAlternateXslt)
        Me.grpOptions.Controls.Add(Me.cboXslt)
        Me.grpOptions.Controls.Add(Me.btnBrowseXslt)
        Me.grpOptions.Controls.Add(Me.lblDelayStart)
        Me.grpOptions.Controls.Add(Me.txtDelayStart)
        Me.grpOptions.Controls.Add(Me.lblCompletion)
        Me.grpOptions.Controls.Add(Me.txtCompletion)
        Me.grpOptions.Controls.Add(Me.lblCommandLine)
        Me.grpOptions.Controls.Add(Me.txtCommandLine)
        Me.grpOptions.Location = New System.Drawing.Point(8, 238)
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.Size = New System.Drawing.Size(480, 164)
        Me.grpOptions.TabIndex = 3
        Me.grpOptions.TabStop = False
        Me.grpOptions.Text = "Options"
        '
        'chkAllowAbort
        '
        Me.chkAllowAbort.Location = New System.Drawing.Point(10, 20)
        Me.chkAllowAbort.Name = "chkAllowAbort"
        Me.chkAllowAbort.Size = New System.Drawing.Size(150, 20)
        Me.chkAllowAbort.TabIndex = 0
        Me.chkAllowAbort.Text = "Allow abort"
        '
        'chkNewWindow
        '
        Me.chkNewWindow.Location = New System.Drawing.Point(180, 20)
        Me.chkNewWindow.Name = "chkNewWindow"
        Me.chkNewWindow.Size = New System.Drawing.Size(200, 20)
        Me.chkNewWindow.TabIndex = 1
        Me.chkNewWindow.Text = "Report in new window"
        '
        'chkAlternateXslt
        '
        Me.chkAlternateXslt.Location = New System.Drawing.Point(10, 48)
        Me.chkAlternateXslt.Name = "chkAlternateXslt"
        Me.chkAlternateXslt.Size = New System.Drawing.Size(110, 20)
        Me.chkAlternateXslt.TabIndex = 2
        Me.chkAlternateXslt.Text = "Alternate XSLT"
        '
        'cboXslt
        '
        Me.cboXslt.Location = New System.Drawing.Point(124, 48)
        Me.cboXslt.Name = "cboXslt"
        Me.cboXslt.Size = New System.Drawing.Size(306, 21)
        Me.cboXslt.TabIndex = 3
        '
        'btnBrowseXslt
        '
        Me.btnBrowseXslt.Location = New System.Drawing.Point(438, 47)
        Me.btnBrowseXslt.Name = "btnBrowseXslt"
        Me.btnBrowseXslt.Size = New System.Drawing.Size(32, 23)
        Me.btnBrowseXslt.TabIndex = 4
        Me.btnBrowseXslt.Text = "..."
        '
        'lblDelayStart
        '
        Me.lblDelayStart.Location = New System.Drawing.Point(10, 80)
        Me.lblDelayStart.Name = "lblDelayStart"
        Me.lblDelayStart.Size = New System.Drawing.Size(110, 20)
        Me.lblDelayStart.TabIndex = 5
        Me.lblDelayStart.Text = "Delay start (ms)"
        '
        'txtDelayStart
        '
        Me.txtDelayStart.Location = New System.Drawing.Point(124, 78)
        Me.txtDelayStart.Name = "txtDelayStart"
        Me.txtDelayStart.Size = New System.Drawing.Size(80, 20)
        Me.txtDelayStart.TabIndex = 6
        '
        'lblCompletion
        '
        Me.lblCompletion.Location = New System.Drawing.Point(230, 80)
        Me.lblCompletion.Name = "lblCompletion"
        Me.lblCompletion.Size = New System.Drawing.Size(110, 20)
        Me.lblCompletion.TabIndex = 7
        Me.lblCompletion.Text = "Completion (ms)"
        '
        'txtCompletion
        '
        Me.txtCompletion.Location = New System.Drawing.Point(344, 78)
        Me.txtCompletion.Name = "txtCompletion"
        Me.txtCompletion.Size = New System.Drawing.Size(80, 20)
        Me.txtCompletion.TabIndex = 8
        '
        'lblCommandLine
        '
        Me.lblCommandLine.Location = New System.Drawing.Point(10, 112)
        Me.lblCommandLine.Name = "lblCommandLine"
        Me.lblCommandLine.Size = New System.Drawing.Size(140, 20)
        Me.lblCommandLine.TabIndex = 9
        Me.lblCommandLine.Text = "Extra command line"
        '
        'txtCommandLine
        '
        Me.txtCommandLine.Location = New System.Drawing.Point(10, 132)
        Me.txtCommandLine.Name = "txtCommandLine"
        Me.txtCommandLine.Size = New System.Drawing.Size(460, 20)
        Me.txtCommandLine.TabIndex = 10
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(326, 410)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(75, 23)
        Me.btnRun.TabIndex = 4
        Me.btnRun.Text = "Run"
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(413, 410)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        '
        'CASTesterLauncher
        '
        Me.AcceptButton = Me.btnRun
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(496, 441)
        Me.Controls.Add(Me.grpAssembly)
        Me.Controls.Add(Me.grpTestMethod)
        Me.Controls.Add(Me.grpRun)
        Me.Controls.Add(Me.grpOptions)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "CASTesterLauncher"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CAS/Tester Launcher"
        Me.grpAssembly.ResumeLayout(False)
        Me.grpTestMethod.ResumeLayout(False)
        Me.grpTestMethod.PerformLayout()
        Me.grpRun.ResumeLayout(False)
        Me.grpOptions.ResumeLayout(False)
        Me.grpOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpAssembly As System.Windows.Forms.GroupBox
    Friend WithEvents cboAssembly As System.Windows.Forms.ComboBox
    Friend WithEvents btnBrowseAssembly As System.Windows.Forms.Button
    Friend WithEvents grpTestMethod As System.Windows.Forms.GroupBox
    Friend WithEvents rdoClass As System.Windows.Forms.RadioButton
    Friend WithEvents txtClassName As System.Windows.Forms.TextBox
    Friend WithEvents rdoScript As System.Windows.Forms.RadioButton
    Friend WithEvents cboTestScript As System.Windows.Forms.ComboBox
    Friend WithEvents btnBrowseScript As System.Windows.Forms.Button
    Friend WithEvents grpRun As System.Windows.Forms.GroupBox
    Friend WithEvents rdoAllTests As System.Windows.Forms.RadioButton
    Friend WithEvents rdoSingleTest As System.Windows.Forms.RadioButton
    Friend WithEvents cboTestName As System.Windows.Forms.ComboBox
    Friend WithEvents grpOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkAllowAbort As System.Windows.Forms.CheckBox
    Friend WithEvents chkNewWindow As System.Windows.Forms.CheckBox
    Friend WithEvents chkAlternateXslt As System.Windows.Forms.CheckBox
    Friend WithEvents cboXslt As System.Windows.Forms.ComboBox
    Friend WithEvents btnBrowseXslt As System.Windows.Forms.Button
    Friend WithEvents lblDelayStart As System.Windows.Forms.Label
    Friend WithEvents txtDelayStart As System.Windows.Forms.TextBox
    Friend WithEvents lblCompletion As System.Windows.Forms.Label
    Friend WithEvents txtCompletion As System.Windows.Forms.TextBox
    Friend WithEvents lblCommandLine As System.Windows.Forms.Label
    Friend WithEvents txtCommandLine As System.Windows.Forms.TextBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents dlgOpenFile As System.Windows.Forms.OpenFileDialog
End Class

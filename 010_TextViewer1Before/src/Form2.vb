' Gives a form that emails the text of MessageSource, launches a program the user picks, and
' starts a background thread that runs SimpleThread.RunThread. MessageSource is a public field
' that must refer to a text box before Button1 is clicked.
Imports System.Threading
Imports System.Web.Mail

Public Class Form2

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public MessageSource As System.Windows.Forms.TextBox

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim newMail As New MailMessage
        ' The same address box fills both From and To, so the message goes back to the sender.
        newMail.From = TextAddress.Text
        newMail.Body = MessageSource.Text
        newMail.Subject = TextTitle.Text
        newMail.To = TextAddress.Text
        SmtpMail.Send(newMail)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TextTitle.Focus()
    End Sub

    ''' <summary>
    ''' One dialog instance is reused across clicks.
    ''' </summary>
    Private openFileDialog2 As New System.Windows.Forms.OpenFileDialog
    Private Sub ButtonFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFile.Click
        Me.openFileDialog2.CheckFileExists = True
        Me.openFileDialog2.Filter = "Programs (*.EXE)|*.exe|All files (*.*)|*.*"
        ' FilterIndex counts from 1, so this preselects the Programs filter.
        Me.openFileDialog2.FilterIndex = 1
        Me.openFileDialog2.RestoreDirectory = True
        If Me.openFileDialog2.ShowDialog() = DialogResult.OK Then
            TextShell.Text = Me.openFileDialog2.FileName
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Runs whatever path the text box holds, whether typed or chosen through the dialog.
        Shell(TextShell.Text)
    End Sub

    Private Sub ButtonThread_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonThread.Click
        Dim t As New SimpleThread
        Dim ts As ThreadStart
        Dim newThread As Thread
        ' The delegate is bound to this SimpleThread instance. No reference to the thread is kept,
        ' so it is never joined.
        ts = New ThreadStart(AddressOf t.RunThread)
        newThread = New Thread(ts)
        newThread.Start()
    End Sub
End Class

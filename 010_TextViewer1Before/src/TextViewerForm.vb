' A Windows Forms text viewer that loads text into TextBox1 and keeps a list of up to four
' recently opened paths in the menu items MenuRecent1 to MenuRecent4. Load restores the last
' folder and that list from the current user's registry. Opening a file through the dialog pushes
' its path onto the top of the list and writes the list back. Clicking a recent entry reopens that
' file, or drops the entry and shifts the lower ones up if opening fails. Every entry's text is a
' three-character prefix such as "&2 " followed by the path, and FileHistoryCount, shared by all
' handlers, says how many slots are filled.
Imports Microsoft.Win32

Public Class TextViewerForm

    ''' <summary>
    ''' STAThread gives the UI thread the single-threaded apartment that Windows Forms and its
    ''' common dialogs need.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New TextViewerForm())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Const MAX_PATHS As Integer = 4
    ''' <summary>
    ''' Kept as a field so the InitialDirectory set in Load applies to the first dialog shown.
    ''' </summary>
    Private openFileDialog1 As New OpenFileDialog()
    ''' <summary>
    ''' Number of filled recent slots, from 0 to 4; slot n is MenuRecentn, and every handler
    ''' branches on this value.
    ''' </summary>
    Private FileHistoryCount As Integer

    ''' <summary>
    ''' Cancelling the dialog exits before the recent list or the registry is touched.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click

        openFileDialog1.CheckFileExists = True

        ' The filter is a list of description|pattern pairs, and FilterIndex is one-based, so 1
        ' selects the text files entry.
        openFileDialog1.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*"
        openFileDialog1.FilterIndex = 1
        openFileDialog1.RestoreDirectory = True


        If openFileDialog1.ShowDialog() = DialogResult.OK Then
            Dim mysr As New IO.StreamReader(openFileDialog1.FileName)

            TextBox1.Text = mysr.ReadToEnd()

            mysr.Close()
        Else
            Exit Sub
        End If

        ' Shifts each entry down one slot and puts the new path in slot 1, copying from the bottom
        ' up so each old value is read before it is overwritten. For example, with count 2 holding
        ' a and b, opening c gives slots c, a, b and count 3.
        Select Case FileHistoryCount
            Case 0
                MenuRecent1.Text = "&1 " & openFileDialog1.FileName
                MenuRecent1.Enabled = True
                FileHistoryCount = 1
            Case 1
                ' Substring(3, Length - 3) strips the "&1 " prefix, where & makes the digit the
                ' menu's access key; "&1 C:\a.txt" gives "C:\a.txt".
                MenuRecent2.Text = "&2 " & MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " & openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent2.Visible = True
                FileHistoryCount = 2
            Case 2
                MenuRecent3.Text = "&3 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " & MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " & openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent3.Visible = True
                FileHistoryCount = 3
            Case 3
                MenuRecent4.Text = "&4 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                MenuRecent3.Text = "&3 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " & MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " & openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent4.Visible = True
                FileHistoryCount = 4
            ' With all four slots full, the old slot 4 path is dropped and the count stays at 4.
            Case 4
                MenuRecent4.Text = "&4 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                MenuRecent3.Text = "&3 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " & MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " & openFileDialog1.FileName
                MenuRecent1.Enabled = True
        End Select

        'Now persist to the registry

        Dim regkey As RegistryKey
        Dim maindir As RegistryKey
        Dim pathcount As Integer

        ' CreateSubKey opens the key under HKEY_CURRENT_USER for writing, creating it first if it
        ' does not exist.
        maindir = Registry.CurrentUser

        'Store last directory
        regkey = maindir.CreateSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1")
        ' The folder of the chosen file, which Load reads back as the dialog's starting folder.
        regkey.SetValue("LastDir", IO.Path.GetDirectoryName(openFileDialog1.FileName))
        regkey.Close()

        'Now Add file name
        regkey = maindir.CreateSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory")

        'Write the count
        regkey.SetValue("Count", FileHistoryCount)
        ' Writes values named "1" through the count, each holding one slot's path with its prefix
        ' removed; with a count of 3 these are "1", "2" and "3".
        For pathcount = 0 To FileHistoryCount - 1
            Select Case pathcount
                Case 0
                    regkey.SetValue((pathcount + 1).ToString, MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3))
                Case 1
                    regkey.SetValue((pathcount + 1).ToString, MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3))
                Case 2
                    regkey.SetValue((pathcount + 1).ToString, MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3))
                Case 3
                    regkey.SetValue((pathcount + 1).ToString, MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3))
            End Select
        Next
        regkey.Close()
    End Sub

    ''' <summary>
    ''' Starts with an empty list and the startup folder, then overrides them from the registry. If
    ''' the main key is missing, it returns with those defaults.
    ''' </summary>
    Private Sub TestForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim regkey As RegistryKey
        Dim maindir As RegistryKey
        Dim pathcount As Integer

        FileHistoryCount = 0
        openFileDialog1.InitialDirectory = Application.StartupPath

        maindir = Registry.CurrentUser
        regkey = maindir.OpenSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1")
        If regkey Is Nothing Then
            Exit Sub
        Else
            openFileDialog1.InitialDirectory = regkey.GetValue("LastDir").ToString()
            regkey.Close()
        End If

        ' History is kept in its own subkey, so LastDir can still be applied when no history
        ' exists yet.
        regkey = maindir.OpenSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory")

        If regkey Is Nothing Then
            Exit Sub
        End If


        'Get count
        FileHistoryCount = CInt(regkey.GetValue("Count"))
        ' CInt turns a missing Count value (Nothing) into 0, so the loop does not run and the list
        ' stays empty. MenuRecent1 is shown or greyed through Enabled, while slots 2 to 4 are
        ' shown or hidden through Visible, matching the removal code below.
        For pathcount = 0 To FileHistoryCount - 1
            Select Case pathcount
                Case 0
                    MenuRecent1.Text = "&1 " & regkey.GetValue((pathcount + 1).ToString).ToString
                    MenuRecent1.Enabled = True
                Case 1
                    MenuRecent2.Text = "&2 " & regkey.GetValue((pathcount + 1).ToString).ToString
                    MenuRecent1.Enabled = True
                    MenuRecent2.Visible = True
                Case 2
                    MenuRecent3.Text = "&3 " & regkey.GetValue((pathcount + 1).ToString).ToString
                    MenuRecent1.Enabled = True
                    MenuRecent3.Visible = True

                Case 3
                    MenuRecent4.Text = "&4 " & regkey.GetValue((pathcount + 1).ToString).ToString
                    MenuRecent1.Enabled = True
                    MenuRecent4.Visible = True

            End Select
        Next
        regkey.Close()
    End Sub

    ''' <summary>
    ''' Closing the main form ends Application.Run and with it the program.
    ''' </summary>
    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any exception from opening the path, not only a missing file, is reported as "no longer
    ''' exists". The entry is then removed by moving the lower entries up one slot and hiding the
    ''' last one.
    ''' </summary>
    Private Sub MenuRecent1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent1.Click
        Dim sr As IO.StreamReader

        Try
            sr = New IO.StreamReader(MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3))
        Catch
            MsgBox("The file " & MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3) & " no longer exists.")
            ' For example, with count 3 holding a, b and c, a failing a gives b and c with slot 3
            ' hidden and a count of 2. With one entry, slot 1 goes back to the disabled "Recent
            ' Files" placeholder.
            Select Case FileHistoryCount
                Case 1
                    MenuRecent1.Text = "Recent Files"
                    MenuRecent1.Enabled = False
                    FileHistoryCount = 0
                Case 2
                    MenuRecent1.Text = "&1 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Visible = False
                    FileHistoryCount = 1
                Case 3
                    MenuRecent1.Text = "&1 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Text = "&2 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent1.Text = "&1 " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Text = "&2 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Text = "&3 " & MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            ' Leaving here is required, because sr was never assigned when the constructor threw.
            Exit Sub

        End Try

        TextBox1.Text = sr.ReadToEnd()
        sr.Close()
    End Sub

    ''' <summary>
    ''' Same scheme as slot 1, but only entries below slot 2 move up. With count 2, slot 2 is just
    ''' hidden, and its stale text is replaced the next time a file is opened through the dialog.
    ''' </summary>
    Private Sub MenuRecent2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent2.Click
        Dim sr As IO.StreamReader

        Try
            sr = New IO.StreamReader(MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3))
        Catch
            MsgBox("The file " & MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3) & " no longer exists.")
            Select Case FileHistoryCount
                Case 2
                    MenuRecent2.Visible = False
                    FileHistoryCount = 1
                Case 3
                    MenuRecent2.Text = "&2 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent2.Text = "&2 " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Text = "&3 " & MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            Exit Sub
        End Try

        TextBox1.Text = sr.ReadToEnd()
        sr.Close()
    End Sub

    ''' <summary>
    ''' Only slot 4 can move up into slot 3; with count 3, slot 3 is simply hidden.
    ''' </summary>
    Private Sub MenuRecent3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent3.Click

        Dim sr As IO.StreamReader

        Try
            sr = New IO.StreamReader(MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3))
        Catch
            MsgBox("The file " & MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3) & " no longer exists.")
            Select Case FileHistoryCount
                Case 3
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent3.Text = "&3 " & MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            Exit Sub
        End Try

        TextBox1.Text = sr.ReadToEnd()
        sr.Close()

    End Sub

    ''' <summary>
    ''' Slot 4 is the last slot, so a failure only hides it and lowers the count to 3.
    ''' </summary>
    Private Sub MenuRecent4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent4.Click

        Dim sr As IO.StreamReader

        Try
            sr = New IO.StreamReader(MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3))
        Catch
            MsgBox("The file " & MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3) & " no longer exists.")
            MenuRecent4.Visible = False
            FileHistoryCount = 3
            Exit Sub
        End Try

        TextBox1.Text = sr.ReadToEnd()
        sr.Close()

    End Sub

    ''' <summary>
    ''' Show is modeless, so this returns at once and both forms stay usable; the new form is given
    ''' TextBox1 itself as MessageSource.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        Dim frm As New Form2

        frm.MessageSource = TextBox1
        frm.Show()

    End Sub

    ''' <summary>
    ''' Downloads a text resource from a fixed web address with WebClient.OpenRead and shows it in
    ''' TextBox1.
    ''' </summary>
    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        Dim myReq As New System.Net.WebClient
        Dim stream As System.IO.Stream
        Dim myreader As IO.StreamReader

        stream = myReq.OpenRead("http://www.ralnorix.com/testhttp.txt")
        myreader = New IO.StreamReader(stream)

        TextBox1.Text = myreader.ReadToEnd
        stream.Close()

    End Sub

    ''' <summary>
    ''' Writes TextBox1 line by line to the chosen file, replacing any existing content; cancelling
    ''' writes nothing.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        Dim filesave As New SaveFileDialog
        Dim sw As IO.StreamWriter
        Dim ln As Integer

        filesave.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*"
        filesave.FilterIndex = 1
        filesave.RestoreDirectory = True
        filesave.InitialDirectory = Application.StartupPath

        If filesave.ShowDialog(Me) = DialogResult.OK Then
            sw = New IO.StreamWriter(filesave.FileName)
            ' GetUpperBound(0) is the last index, so an empty text box (upper bound -1) skips the
            ' loop and leaves an empty file. WriteLine ends every line, including the last, with a
            ' newline.
            For ln = 0 To TextBox1.Lines.GetUpperBound(0)
                sw.WriteLine(TextBox1.Lines(ln))
            Next ln
            sw.Close()
        End If

    End Sub
End Class

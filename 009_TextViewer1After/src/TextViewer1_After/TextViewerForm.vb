' Shows a text file's contents in TextBox1. The file can come from an open dialog, from a
' recent-files menu or from a fixed web address, and the box's lines can be saved to a file picked
' in a save dialog. The load handler and the open handler share FileHistoryCount and the
' MenuRecent1 to MenuRecent4 items. Each caption holds a path behind a three-character accelerator
' prefix, and the count says how many items are live. History and last folder are read from the
' current user's registry hive on load and written back after each successful open while
' CanAccessRegistry is True.
Namespace TextViewer1_After
Partial Public Class TextViewerForm

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Code to pick, save and recall previously selected files. "
    Const MAX_PATHS As Integer = 4
    ''' <summary>
    ''' Kept as a field so the InitialDirectory set in the load handler is still in place when the
    ''' open handler shows the dialog.
    ''' </summary>
    Dim openFileDialog1 As New OpenFileDialog()
    ''' <summary>
    ''' Number of MenuRecent items currently holding a path, from 0 to 4; item n is live when n is
    ''' at most this count.
    ''' </summary>
    Dim FileHistoryCount As Integer
    ''' <summary>
    ''' Set True on load and cleared only when reading the registry throws; it gates the registry
    ''' write-back in MenuItem2_Click.
    ''' </summary>
    Dim CanAccessRegistry As Boolean
#End Region

    ''' <summary>
    ''' Loads the chosen file into the box, then pushes its path onto the top of the recent list and
    ''' stores the list and the file's folder in the registry.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        ' Show a FileOpen dialog
        Dim i As Integer
        Dim keyThis As Microsoft.Win32.RegistryKey
        Dim keyMain As Microsoft.Win32.RegistryKey
        Dim reader As System.IO.StreamReader
        Dim result As DialogResult

        ' The dialog itself refuses names of files that do not exist, so the reader below is only
        ' handed existing paths.
        openFileDialog1.CheckFileExists = True
        openFileDialog1.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*"
        openFileDialog1.FilterIndex = 1
        openFileDialog1.RestoreDirectory = True

        Try
            ' Any exception from showing the dialog is reported as a security refusal, and nothing
            ' else changes.
            result = openFileDialog1.ShowDialog()
        Catch
            MessageBox.Show("The current security settings do not allow you to use File Explorer to select the file.", "TextViewer1 Error")
            Exit Sub
        End Try

        ' A cancel exits before the history is touched, and so does a failed read below, so only
        ' files that were read enter the list.
        If result = DialogResult.OK Then
            Try
                reader = New System.IO.StreamReader(openFileDialog1.FileName)
                TextBox1.Text = reader.ReadToEnd()
                reader.Close()
            Catch
                MessageBox.Show("You do not have permission to open file " + openFileDialog1.FileName, "TextViewer1 Error")
                Exit Sub
            End Try
        Else
            Exit Sub
        End If

        'Maintain a list of the "MAX_PATHS" most recently used files.  The new file is put at the top of the list,
        'the other items move down and, when the list is full, the bottom item is thrown away.
        Select Case FileHistoryCount
            Case 0
                MenuRecent1.Text = "&1 " + openFileDialog1.FileName
                MenuRecent1.Enabled = True
                FileHistoryCount = 1
            Case 1
                ' Substring(3) strips the three-character prefix so only the path moves down, e.g.
                ' "&1 C:\a.txt" becomes "&2 C:\a.txt"; the ampersand marks the menu accelerator.
                MenuRecent2.Text = "&2 " + MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " + openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent2.Visible = True
                FileHistoryCount = 2
            Case 2
                ' Captions are copied from the bottom up so each source is read before it is
                ' overwritten.
                MenuRecent3.Text = "&3 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " + MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " + openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent3.Visible = True
                FileHistoryCount = 3
            Case 3
                MenuRecent4.Text = "&4 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                MenuRecent3.Text = "&3 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " + MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " + openFileDialog1.FileName
                MenuRecent1.Enabled = True
                MenuRecent4.Visible = True
                FileHistoryCount = 4
            ' With a full list A, B, C, D and new file E, the items become E, A, B, C and D is
            ' dropped; the count stays 4. A path already in the list is pushed like any other, so
            ' it can appear twice.
            Case 4
                MenuRecent4.Text = "&4 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                MenuRecent3.Text = "&3 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                MenuRecent2.Text = "&2 " + MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3)
                MenuRecent1.Text = "&1 " + openFileDialog1.FileName
                MenuRecent1.Enabled = True
        End Select

        ' CreateSubKey opens the key under HKEY_CURRENT_USER, creating it on first use.
        If CanAccessRegistry = True Then
            keyThis = Microsoft.Win32.Registry.CurrentUser
            ' Save the directory in which the user picked the file.
            keyMain = keyThis.CreateSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1")
            ' The load handler later uses this folder as the dialog's InitialDirectory.
            keyMain.SetValue("LastDir", System.IO.Path.GetDirectoryName(openFileDialog1.FileName))
            keyMain.Close()
            ' The FileHistory subkey holds Count plus values named "1" to Count, each a bare path
            ' in menu order.
            keyMain = keyThis.CreateSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory")
            ' Save the history of the previously picked files.
            keyMain.SetValue("Count", FileHistoryCount)
            ' Index i maps to menu item i + 1; a count of 3 writes values "1", "2" and "3" from
            ' MenuRecent1 to MenuRecent3. Higher-numbered values from earlier sessions remain, but
            ' loading reads only up to Count.
            For i = 0 To FileHistoryCount - 1
                Select Case i
                    Case 0
                        keyMain.SetValue((i + 1).ToString(), MenuRecent1.Text.Substring(3, _
                                                                    MenuRecent1.Text.Length - 3))
                    Case 1
                        keyMain.SetValue((i + 1).ToString(), MenuRecent2.Text.Substring(3, _
                                                                    MenuRecent2.Text.Length - 3))
                    Case 2
                        keyMain.SetValue((i + 1).ToString(), MenuRecent3.Text.Substring(3, _
                                                                    MenuRecent3.Text.Length - 3))
                    Case 3
                        keyMain.SetValue((i + 1).ToString(), MenuRecent4.Text.Substring(3, _
                                                                    MenuRecent4.Text.Length - 3))
                End Select
            Next i
            keyMain.Close()
        End If
    End Sub


    ''' <summary>
    ''' Resets the shared state, then reads the last folder and the history. It exits early when
    ''' either key is missing, leaving the startup folder and an empty menu.
    ''' </summary>
    Private Sub TestForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim RegMain As Microsoft.Win32.RegistryKey = Nothing
        Dim RegPerUser As Microsoft.Win32.RegistryKey

        FileHistoryCount = 0
        CanAccessRegistry = True
        ' Fallback initial directory, used when no LastDir is stored.
        openFileDialog1.InitialDirectory = Application.StartupPath
        Try
            RegPerUser = Microsoft.Win32.Registry.CurrentUser
            ' Read in the last directory in which the user picked a file.
            RegMain = RegPerUser.OpenSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1")
            ' A missing key is not an error: CanAccessRegistry stays True, so the first open
            ' creates the keys.
            If RegMain Is Nothing Then Exit Sub
            ' Use the directory in which the user last picked a file as the initial directory.
            openFileDialog1.InitialDirectory = RegMain.GetValue("LastDir").ToString()
            ' Read in the history of the most previously picked files.
            RegMain = RegPerUser.OpenSubKey("SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory")
            If RegMain Is Nothing Then Exit Sub
            ' RegMain now points at the FileHistory key, so the loop below reads the numbered
            ' values from it.
            FileHistoryCount = CInt(RegMain.GetValue("Count"))
        Catch
            ' Clearing the flag stops MenuItem2_Click from writing to the registry for the rest of
            ' the session.
            Console.WriteLine("TextViewer - Not able to access registry.  File history cannot be saved.")
            CanAccessRegistry = False
        End Try

        ' Read back the most previously picked files from the registry and put them in the menu.
        For i = 0 To FileHistoryCount - 1
            Select Case i
                Case 0
                    MenuRecent1.Text = "&1 " + RegMain.GetValue((i + 1).ToString()).ToString()
                    MenuRecent1.Enabled = True
                Case 1
                    MenuRecent2.Text = "&2 " + RegMain.GetValue((i + 1).ToString()).ToString()
                    MenuRecent1.Enabled = True
                    MenuRecent2.Visible = True
                Case 2
                    MenuRecent3.Text = "&3 " + RegMain.GetValue((i + 1).ToString()).ToString()
                    MenuRecent1.Enabled = True
                    MenuRecent3.Visible = True
                Case 3
                    MenuRecent4.Text = "&4 " + RegMain.GetValue((i + 1).ToString()).ToString()
                    MenuRecent1.Enabled = True
                    MenuRecent4.Visible = True
            End Select
        Next i
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click
        ' Close this form.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the path in the first caption. If the file is gone, the entry is removed by shifting
    ''' the later entries up.
    ''' </summary>
    Private Sub MenuRecent1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent1.Click
        Dim reader As System.IO.StreamReader
        Try
            reader = New System.IO.StreamReader(MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3))
        Catch ex As System.IO.FileNotFoundException
            MessageBox.Show("The file " + MenuRecent1.Text.Substring(3, MenuRecent1.Text.Length - 3) + " no longer exists.", "TextViewer1 Error")
            ' With A, B, C and A missing, the items become B and C, MenuRecent3 is hidden and the
            ' count becomes 2. With a count of 1, item 1 stays visible but reverts to the "Recent
            ' Files" placeholder and is disabled.
            Select Case FileHistoryCount
                Case 1
                    MenuRecent1.Text = "Recent Files"
                    MenuRecent1.Enabled = False
                    FileHistoryCount = 0
                Case 2
                    MenuRecent1.Text = "&1 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Visible = False
                    FileHistoryCount = 1
                Case 3
                    MenuRecent1.Text = "&1 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Text = "&2 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent1.Text = "&1 " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3)
                    MenuRecent2.Text = "&2 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Text = "&3 " + MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            Exit Sub
        Catch
            MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", "TextViewer1 Error")
            Exit Sub
        End Try
        ' Reached only when the reader was created.
        TextBox1.Text = reader.ReadToEnd()
        reader.Close()
    End Sub

    ''' <summary>
    ''' Same pattern as MenuRecent1_Click; item 1 is never changed here.
    ''' </summary>
    Private Sub MenuRecent2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent2.Click
        Dim reader As System.IO.StreamReader
        Try
            reader = New System.IO.StreamReader(MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3))
        Catch ex As System.IO.FileNotFoundException
            MessageBox.Show("The file " + MenuRecent2.Text.Substring(3, MenuRecent2.Text.Length - 3) + " no longer exists.", "TextViewer1 Error")
            ' With a count of 2, hiding item 2 is enough; its stale caption is overwritten on the
            ' next push.
            Select Case FileHistoryCount
                Case 2
                    MenuRecent2.Visible = False
                    FileHistoryCount = 1
                Case 3
                    MenuRecent2.Text = "&2 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent2.Text = "&2 " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3)
                    MenuRecent3.Text = "&3 " + MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            Exit Sub
        Catch
            MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", "TextViewer1 Error")
            Exit Sub
        End Try
        TextBox1.Text = reader.ReadToEnd()
        reader.Close()
    End Sub

    Private Sub MenuRecent3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent3.Click
        Dim reader As System.IO.StreamReader
        Try
            reader = New System.IO.StreamReader(MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3))
        Catch ex As System.IO.FileNotFoundException
            MessageBox.Show("The file " + MenuRecent3.Text.Substring(3, MenuRecent3.Text.Length - 3) + " no longer exists.", "TextViewer1 Error")
            ' Only item 4 can move up into this slot.
            Select Case FileHistoryCount
                Case 3
                    MenuRecent3.Visible = False
                    FileHistoryCount = 2
                Case 4
                    MenuRecent3.Text = "&3 " + MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3)
                    MenuRecent4.Visible = False
                    FileHistoryCount = 3
            End Select
            Exit Sub
        Catch
            MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", "TextViewer1 Error")
            Exit Sub
        End Try
        TextBox1.Text = reader.ReadToEnd()
        reader.Close()
    End Sub

    Private Sub MenuRecent4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRecent4.Click
        Dim reader As System.IO.StreamReader
        Try
            reader = New System.IO.StreamReader(MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3))
        Catch ex As System.IO.FileNotFoundException
            MessageBox.Show("The file " + MenuRecent4.Text.Substring(3, MenuRecent4.Text.Length - 3) + " no longer exists.", "TextViewer1 Error")
            ' Item 4 is the last slot, so hiding it and lowering the count to 3 removes the entry.
            MenuRecent4.Visible = False
            FileHistoryCount = 3
            Exit Sub
        Catch
            MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", "TextViewer1 Error")
            Exit Sub
        End Try
        TextBox1.Text = reader.ReadToEnd()
        reader.Close()
    End Sub

    ''' <summary>
    ''' Each click creates a new Form2, hands it the text box through MessageSource, and shows it
    ''' without blocking this form.
    ''' </summary>
    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem6.Click
        Dim Form2Instance As New Form2()
        Form2Instance.MessageSource = TextBox1
        Form2Instance.Show()
    End Sub

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem7.Click
        ' Get a file over the internet.
        Dim wc As System.Net.WebClient
        Dim stream As System.IO.Stream
        Dim reader As System.IO.StreamReader

        Try
            ' Fetches a fixed address; any failure, whether network or permission, produces the
            ' same message and leaves the box unchanged.
            wc = New System.Net.WebClient()
            stream = wc.OpenRead("http://www.ralnorix.example/testhttp.txt")
            reader = New System.IO.StreamReader(stream)
            TextBox1.Text = reader.ReadToEnd()
            stream.Close()
        Catch
            MessageBox.Show("Unable to access website.  It may be unreachable or you may not have permission to access internet sites.", "TextViewer1 Error")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the box's contents to a file chosen in a save dialog.
    ''' </summary>
    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem8.Click
        Dim saveDialog As New SaveFileDialog()
        Dim writer As System.IO.StreamWriter
        Dim i As Integer
        saveDialog.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*"
        saveDialog.FilterIndex = 1
        saveDialog.RestoreDirectory = True
        ' Starts in the startup folder each time, independent of the stored LastDir.
        saveDialog.InitialDirectory = Application.StartupPath
        If saveDialog.ShowDialog(Me) = DialogResult.OK Then
            Try
                writer = New System.IO.StreamWriter(saveDialog.FileName)
            Catch
                MessageBox.Show("You do not have permission to save file " + saveDialog.FileName, "TextViewer1 Error")
                Exit Sub
            End Try
            ' GetUpperBound(0) is Lines.Length - 1, so an empty box gives -1, the loop is skipped
            ' and an empty file is written. WriteLine ends every line with a newline, so "a" and
            ' "b" are saved as "a", newline, "b", newline.
            For i = 0 To TextBox1.Lines.GetUpperBound(0)
                writer.WriteLine(TextBox1.Lines(i))
            Next i
            writer.Close()
        End If
    End Sub

End Class
End Namespace

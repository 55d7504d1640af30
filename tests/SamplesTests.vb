Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The sample programs (008 to 017) doing their jobs: the forms through their own event handlers
''' (dialogs and message boxes answered as a user would), the console samples run as processes.
''' Needs the start environment (stubs/env.sh: Win32 stand-in, HTTP and SMTP stand-ins) and Xvfb.
''' </summary>
<Collection("CASTesterLauncher")> _
Public Class SamplesTests

    ''' <summary>
    ''' Found once, when the class is first used; sample executables and the served rate files are
    ''' located from it.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Under this current-user key the viewers keep LastDir and a FileHistory subkey; the tests
    ''' clear it for a known start.
    ''' </summary>
    Private Const HistoryKey As String = "SOFTWARE\Ralnorix\CASTest\TextViewer1"

    Private Shared Function FindRoot() As String
        ' Starting from the test assembly's folder, parent folders are walked until one holds
        ' CASTester.slnx.
        Dim dir As String = Path.GetDirectoryName(New Uri(GetType(SamplesTests).Assembly.CodeBase).LocalPath)
        While Not File.Exists(Path.Combine(dir, "CASTester.slnx"))
            dir = Path.GetDirectoryName(dir)
        End While
        Return dir
    End Function

    ' Calls a form's own event handler as its control would, and rethrows what the handler throws.
    Private Shared Sub Raise(ByVal target As Object, ByVal handler As String)
        Try
            ' Only non-public instance methods are searched; the handler gets Nothing as sender
            ' and EventArgs.Empty.
            target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {Nothing, EventArgs.Empty})
        Catch ex As TargetInvocationException
            ' Reflection wraps what the handler throws in TargetInvocationException. Rethrowing
            ' the inner exception through ExceptionDispatchInfo keeps its stack trace and type, so
            ' Assert.Throws(Of FormatException) sees the real error.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    ' A control or field of a form, by name (VB WithEvents property, C# field, private field).
    Private Shared Function Member(Of T)(ByVal target As Object, ByVal name As String) As T
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        ' A property is tried first, as VB WithEvents controls are properties. Otherwise a field
        ' of that name is read.
        Dim p As PropertyInfo = target.GetType().GetProperty(name, flags)
        If p IsNot Nothing Then Return CType(p.GetValue(target, Nothing), T)
        Return CType(target.GetType().GetField(name, flags).GetValue(target), T)
    End Function

    Private Shared Iterator Function Descendants(ByVal parent As Control) As IEnumerable(Of Control)
        ' Pre-order depth-first: each control is yielded before its children, so controls nested
        ' in panels of a dialog are reached too.
        For Each c As Control In parent.Controls
            Yield c
            For Each d As Control In Descendants(c)
                Yield d
            Next
        Next
    End Function

    ' Runs action while answering, as a user would, the modal windows it opens on this thread:
    ' each file dialog gets the next of fileNames and Open/Save, each message box OK. Returns the
    ' message boxes' texts.
    Private Shared Function Answering(ByVal action As Action, ByVal ParamArray fileNames() As String) As List(Of String)
        ' Message box texts are kept in the order the boxes were answered; file names are used in
        ' the order given.
        Dim messages As New List(Of String)
        Dim names As New Queue(Of String)(fileNames)
        ' A Windows Forms timer ticks through the UI thread's message loop. It therefore keeps
        ' firing while action is blocked inside a modal dialog's own loop.
        Using timer As New System.Windows.Forms.Timer()
            timer.Interval = 50
            AddHandler timer.Tick, _
                Sub()
                    ' OpenForms is copied with ToArray because closing a form changes the
                    ' collection; only modal forms on this thread are answered.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso Not x.InvokeRequired).ToArray()
                        ' A modal form with a private msgbox_text field is taken as a message box:
                        ' its text is recorded and closing it answers OK.
                        Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                        If text IsNot Nothing Then
                            messages.Add(CStr(text.GetValue(f)))
                            f.Close()
                        ElseIf names.Count > 0 Then
                            ' In a file dialog, the first control whose exact type is ComboBox and
                            ' whose style is DropDown is the editable file name box. The next
                            ' queued name is typed there.
                            Descendants(f).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = names.Dequeue()
                            ' The button whose caption, without the & mnemonic, reads Open or Save
                            ' is clicked to accept the dialog. With the queue empty, a dialog is
                            ' left as it is.
                            Descendants(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            ' action runs synchronously. The Using block stops the timer once it returns, so no
            ' tick reaches a later test.
            action()
        End Using
        Return messages
    End Function

    Private Shared Function TempFile(ByVal content As String) As String
        Dim name As String = Path.Combine(Path.GetTempPath(), "samples-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(name, content)
        Return name
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' Polls for at most ten seconds, pumping messages every 50 ms so UI-thread work can go on.
        ' The last check decides the result.
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        While Not condition() AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    ' ---- InterestApp After (013) and Before (016) ----

    <Theory, InlineData(GetType(InterestApp_After.Calculate)), InlineData(GetType(InterestApp_Before.Calculate))> _
    Public Sub InterestAppCalculatesPaymentAndDrawsChart(ByVal formType As Type)
        Using f As Form = CType(Activator.CreateInstance(formType), Form)
            ' Away from the corner where other tests' windows open, as the chart is read off the screen.
            f.StartPosition = FormStartPosition.Manual
            ' The form is placed where CopyFromScreen can read the picture box without another
            ' window over it.
            f.Location = New Point(780, 530)
            f.Show()
            Application.DoEvents()
            Member(Of TextBox)(f, "TextPrincipal").Text = "100000"
            Member(Of TextBox)(f, "TextInterest").Text = "6"
            Member(Of ComboBox)(f, "ComboYears").Text = "30"
            Raise(f, "ButtonCalculate_Click")
            Dim output As String = Member(Of TextBox)(f, "TextOutput").Text
            ' 100000 at 6% over 30 years: 360 months at 0.005 a month. 100000·0.005/(1−1.005^−360)
            ' ≈ 599.5505, shown as $599.55, and 360 times the unrounded amount is 215,838.19.
            Assert.StartsWith("You will pay $599.55 each month for 360 months.", output)
            Assert.EndsWith("Total payment is $215,838.19.", output)
            ' The chart's red bars are on the screen, also once the picture box has been painted
            ' again.
            Dim box As PictureBox = Member(Of PictureBox)(f, "PictureBox1")
            ' Invalidate then Update repaints at once, so the screen shows the chart as it looks
            ' after a later paint, not just the first.
            box.Invalidate()
            box.Update()
            Using shot As New Bitmap(box.Width, box.Height)
                Using g As Graphics = Graphics.FromImage(shot)
                    ' The box's client origin is turned into screen coordinates and that area is
                    ' copied from the real screen.
                    g.CopyFromScreen(box.PointToScreen(Point.Empty), Point.Empty, box.Size)
                End Using
                Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(44 + 1 + 5, 92 - 5).ToArgb())
            End Using
            ' A rate of 0: the principal is spread over the months.
            Member(Of TextBox)(f, "TextInterest").Text = "0"
            Raise(f, "ButtonCalculate_Click")
            ' At 0%, 100000/360 = 277.777…, shown as $277.78, and the total equals the principal.
            Assert.Equal("You will pay $277.78 each month for 360 months." & vbCrLf & "Total payment is $100,000.00.", Member(Of TextBox)(f, "TextOutput").Text)
        End Using
    End Sub

    <Theory, InlineData(GetType(InterestApp_After.Calculate)), InlineData(GetType(InterestApp_Before.Calculate))> _
    Public Sub InterestAppEmptyRateFailsInConversion(ByVal formType As Type)
        Using f As Form = CType(Activator.CreateInstance(formType), Form)
            Member(Of TextBox)(f, "TextPrincipal").Text = "100000"
            Member(Of TextBox)(f, "TextInterest").Text = ""
            Member(Of ComboBox)(f, "ComboYears").Text = "30"
            ' An empty rate must surface as FormatException from the handler, passed on by Raise.
            Assert.Throws(Of FormatException)(Sub() Raise(f, "ButtonCalculate_Click"))
        End Using
    End Sub

    <Theory, InlineData(GetType(InterestApp_After.Calculate), "www.rates-server.example"), InlineData(GetType(InterestApp_Before.Calculate), "www.rates.example")> _
    Public Sub InterestAppGetsCurrentRateFromServer(ByVal formType As Type, ByVal host As String)
        Using f As Form = CType(Activator.CreateInstance(formType), Form)
            Raise(f, "ButtonInternet_Click")
            ' The expected rate is the file kept for that variant's host under stubs/www; the two
            ' variants ask different hosts.
            Assert.Equal(File.ReadAllText(Path.Combine(Root, "stubs", "www", host, "currentInterest.txt")), Member(Of TextBox)(f, "TextInterest").Text)
        End Using
    End Sub

    ''' <summary>
    ''' Loads InterestApp After in an application domain of its own whose proxy (the rates server's
    ''' way out) answers nothing, as with the HTTP stand-in stopped.
    ''' </summary>
    Public Class OfflineInterestApp
        Inherits MarshalByRefObject

        Public Function LoadForm(ByVal online As Boolean) As String
            ' DefaultWebProxy is per application domain, so this unreachable proxy affects only
            ' the domain this object lives in.
            If Not online Then WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:9")
            Using f As New InterestApp_After.Calculate()
                Raise(f, "Calculate_Load")
                ' The result comes back as one string joining the button's Enabled state and the
                ' label text with "|", since only plain values cross the domain boundary.
                Return Member(Of Button)(f, "ButtonInternet").Enabled & "|" & Member(Of Label)(f, "Label10").Text
            End Using
        End Function
    End Class

    <Fact> _
    Public Sub InterestAppAfterLoadTellsWhenServerIsUnreachable()
        ' This call runs in the test's own domain with its usual proxy, so the rate server is
        ' reachable.
        Dim online As String = New OfflineInterestApp().LoadForm(True)
        ' The domain stays loaded: unloading one that made Windows Forms controls brings Mono down.
        Dim domain As AppDomain = AppDomain.CreateDomain("offline", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' CreateInstanceAndUnwrap returns a proxy, so LoadForm(False) runs inside the new domain.
        Dim probe As OfflineInterestApp = CType(domain.CreateInstanceAndUnwrap(GetType(OfflineInterestApp).Assembly.FullName, GetType(OfflineInterestApp).FullName), OfflineInterestApp)
        Assert.StartsWith("True|", online)
        Assert.Equal("False|No internet access.  Please input value manually.", probe.LoadForm(False))
    End Sub

    ' ---- TextViewer1: Before VB (010), After VB (009), Before C# (009) ----

    Private Shared Function NewViewer(ByVal viewer As String) As Form
        Select Case viewer
            Case "010"
                Return New TextViewer1_Before.TextViewerForm()
            Case "009"
                Return New TextViewer1_After.TextViewerForm()
            Case Else
                ' The C# Before viewer is loaded from its built executable by path and created by
                ' type name.
                Dim exe As String = Path.Combine(Root, "009_TextViewer1After/src/TextViewer1_Before/bin/Debug/TextViewer1_Before.exe")
                Return CType(Activator.CreateInstance(Assembly.LoadFrom(exe).GetType("TextViewer1_Before.TextViewerForm")), Form)
        End Select
    End Function

    Private Shared Function Recent(ByVal f As Form, ByVal slot As Integer) As MenuItem
        ' Recent-file menu items are named MenuRecent1, MenuRecent2 and so on.
        Return Member(Of MenuItem)(f, "MenuRecent" & slot)
    End Function

    <Theory, InlineData("010"), InlineData("009"), InlineData("009cs")> _
    Public Sub TextViewerSelectFileShowsItAndKeepsHistory(ByVal viewer As String)
        ' False: no error when the key does not exist yet.
        Registry.CurrentUser.DeleteSubKeyTree(HistoryKey, False)
        Dim first As String = TempFile("first file")
        Dim second As String = TempFile("second file")
        Using f As Form = NewViewer(viewer)
            f.Show()
            ' Two files are opened in turn; the newer one takes slot 1 and pushes the older to
            ' slot 2.
            Answering(Sub() Raise(f, "MenuItem2_Click"), first)
            Answering(Sub() Raise(f, "MenuItem2_Click"), second)
            Assert.Equal("second file", Member(Of TextBox)(f, "TextBox1").Text)
            Assert.Equal("&1 " & second, Recent(f, 1).Text)
            Assert.Equal("&2 " & first, Recent(f, 2).Text)
        End Using
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(HistoryKey & "\FileHistory")
            ' FileHistory keeps a Count value beside numbered entries.
            Assert.Equal(2, CInt(key.GetValue("Count")))
        End Using
        ' The next start reads the history back, and its dialog opens in the folder last picked from.
        Using f As Form = NewViewer(viewer)
            f.Show()
            Assert.Equal("&1 " & second, Recent(f, 1).Text)
            Assert.Equal("&2 " & first, Recent(f, 2).Text)
            Assert.True(Recent(f, 2).Visible)
            Answering(Sub() Raise(f, "MenuItem2_Click"), first)
            ' The dialog's start folder comes from the saved history, so it must be the temp
            ' folder picked from before.
            Assert.Equal(Path.GetDirectoryName(first), Member(Of OpenFileDialog)(f, "openFileDialog1").InitialDirectory)
        End Using
    End Sub

    <Theory, InlineData("010"), InlineData("009"), InlineData("009cs")> _
    Public Sub TextViewerDeletedRecentFileIsReportedAndDropped(ByVal viewer As String)
        Dim gone As String = TempFile("gone")
        Dim gone2 As String = TempFile("gone too")
        Dim kept As String = TempFile("kept")
        File.Delete(gone)
        File.Delete(gone2)
        Registry.CurrentUser.DeleteSubKeyTree(HistoryKey, False)
        ' LastDir is preset so the viewer finds a folder value at start.
        Registry.CurrentUser.CreateSubKey(HistoryKey).SetValue("LastDir", Path.GetTempPath())
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(HistoryKey & "\FileHistory")
            ' Four entries, of which entries 1 and 2 name deleted files.
            key.SetValue("Count", 4)
            key.SetValue("1", gone)
            key.SetValue("2", gone2)
            key.SetValue("3", kept)
            key.SetValue("4", kept & "4")
        End Using
        ' Entry 1 missing with four entries, then with three: the entries below move up in order.
        Using f As Form = NewViewer(viewer)
            f.Show()
            ' Clicking a missing entry shows one message and drops it from the menu. Slot 4 is
            ' hidden once three entries remain.
            Dim messages As List(Of String) = Answering(Sub() Raise(f, "MenuRecent1_Click"))
            Assert.Equal(New String() {"The file " & gone & " no longer exists."}, messages.ToArray())
            Assert.Equal(New String() {"&1 " & gone2, "&2 " & kept, "&3 " & kept & "4"}, {Recent(f, 1).Text, Recent(f, 2).Text, Recent(f, 3).Text})
            Assert.False(Recent(f, 4).Visible)
            ' Slot 1 now holds the second missing file, which is dropped the same way.
            Answering(Sub() Raise(f, "MenuRecent1_Click"))
            Assert.Equal(New String() {"&1 " & kept, "&2 " & kept & "4"}, {Recent(f, 1).Text, Recent(f, 2).Text})
            Assert.False(Recent(f, 3).Visible)
        End Using
        ' The stored history is unchanged: entry 2 missing with four entries.
        Using f As Form = NewViewer(viewer)
            f.Show()
            Answering(Sub() Raise(f, "MenuRecent2_Click"))
            ' A new start shows the removed entries again. Clicking slot 2 drops the second
            ' missing file, and the others move up.
            Assert.Equal(New String() {"&1 " & gone, "&2 " & kept, "&3 " & kept & "4"}, {Recent(f, 1).Text, Recent(f, 2).Text, Recent(f, 3).Text})
            Assert.False(Recent(f, 4).Visible)
        End Using
    End Sub

    <Theory, InlineData("010"), InlineData("009"), InlineData("009cs")> _
    Public Sub TextViewerGetsTextFromWebsite(ByVal viewer As String)
        Using f As Form = NewViewer(viewer)
            ' An empty message list means the download raised no error box.
            Dim messages As List(Of String) = Answering(Sub() Raise(f, "MenuItem7_Click"))
            Assert.Empty(messages)
            Assert.Contains("CAS/Tester runs an assembly", Member(Of TextBox)(f, "TextBox1").Text)
        End Using
    End Sub

    <Theory, InlineData("010"), InlineData("009"), InlineData("009cs")> _
    Public Sub TextViewerSaveAsWritesEachLine(ByVal viewer As String)
        Dim target As String = Path.Combine(Path.GetTempPath(), "samples-" & Guid.NewGuid().ToString("N") & ".txt")
        Using f As Form = NewViewer(viewer)
            f.Show()
            Member(Of TextBox)(f, "TextBox1").Text = "alpha" & vbCrLf & "beta"
            Answering(Sub() Raise(f, "MenuItem8_Click"), target)
        End Using
        ' Each line is written with Environment.NewLine after it, the last line included, whatever
        ' line breaks the text box held.
        Assert.Equal("alpha" & Environment.NewLine & "beta" & Environment.NewLine, File.ReadAllText(target))
    End Sub

    'After's Save As where the file cannot be written (/proc takes no new files) says so
    <Fact>
    Public Sub TextViewerAfterSaveAsWhereItCannotWriteShowsMessage()
        Using f As Form = NewViewer("009")
            f.Show()
            Member(Of TextBox)(f, "TextBox1").Text = "alpha"
            Dim messages As List(Of String) = Answering(Sub() Raise(f, "MenuItem8_Click"), "/proc/samples.txt")
            Assert.Equal(New String() {"You do not have permission to save file /proc/samples.txt"}, messages.ToArray())
        End Using
    End Sub

    ' Form2 (010's, which all three viewers open) as the viewer opens it.
    Private Shared Function OpenForm2(ByVal viewer As Form) As Form
        Raise(viewer, "MenuItem6_Click")
        ' Last() takes the Form2 just opened, should earlier ones still be open.
        Return Application.OpenForms.OfType(Of TextViewer1_Before.Form2)().Last()
    End Function

    <Fact> _
    Public Sub Form2SendsTheTextByEmail()
        ' SMTP_STUB_DIR, if set, names the folder where sent mails are stored as .eml files.
        Dim mailDir As String = If(Environment.GetEnvironmentVariable("SMTP_STUB_DIR"), "/tmp/smtp-stub")
        ' The stamp picks this test's mail out of any others in the folder.
        Dim stamp As String = Guid.NewGuid().ToString("N")
        Using viewer As Form = NewViewer("010")
            viewer.Show()
            Member(Of TextBox)(viewer, "TextBox1").Text = "Mail body " & stamp
            Using f2 As Form = OpenForm2(viewer)
                Member(Of TextBox)(f2, "TextAddress").Text = "reader@example.com"
                Member(Of TextBox)(f2, "TextTitle").Text = "Sample " & stamp
                Raise(f2, "Button1_Click")
            End Using
        End Using
        Dim mail As String = Nothing
        Assert.True(WaitFor(Function()
                                ' Mail may be written after the handler returns, so the folder is
                                ' polled until a file holds the stamped subject.
                                mail = Directory.GetFiles(mailDir, "*.eml").Select(Function(m) File.ReadAllText(m)).FirstOrDefault(Function(m) m.Contains("Sample " & stamp))
                                Return mail IsNot Nothing
                            End Function))
        Assert.Contains("X-Envelope-To: reader@example.com", mail)
        Assert.Contains("Mail body " & stamp, mail)
    End Sub

    <Fact> _
    Public Sub Form2LaunchesApplication()
        Dim marker As String = Path.Combine(Path.GetTempPath(), "samples-" & Guid.NewGuid().ToString("N"))
        Using viewer As Form = NewViewer("010")
            viewer.Show()
            Using f2 As Form = OpenForm2(viewer)
                ' Button4 runs this shell command; the marker file proves it ran.
                Member(Of TextBox)(f2, "TextShell").Text = "touch " & marker
                Raise(f2, "Button4_Click")
            End Using
        End Using
        Assert.True(WaitFor(Function() File.Exists(marker)))
    End Sub

    <Fact> _
    Public Sub Form2StartsThreadThatPrints()
        ' Console output goes to a synchronized writer because the sample's thread writes from
        ' outside this one. The real output is restored in Finally.
        Dim console0 As TextWriter = Console.Out
        Dim captured As New StringWriter()
        Console.SetOut(TextWriter.Synchronized(captured))
        Try
            Using viewer As Form = NewViewer("010")
                viewer.Show()
                Using f2 As Form = OpenForm2(viewer)
                    Raise(f2, "ButtonThread_Click")
                End Using
            End Using
            Assert.True(WaitFor(Function() captured.ToString().Contains("This is from a thread launched by the TextViewer1 application.")))
        Finally
            Console.SetOut(console0)
        End Try
    End Sub

    ' ---- SampleConsoleApp (VB) and CommandLineDemo (C#), 014 ----

    Private Shared Function RunSample(ByVal exe As String, ByVal argument As String, Optional ByVal pumpClipboard As Boolean = False) As String
        ' The sample runs under mono; its path is quoted so spaces in Root survive.
        Dim info As New ProcessStartInfo("mono", Chr(34) & Path.Combine(Root, "014_SampleConsoleApp/src", exe) & Chr(34) & " " & argument)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' Output is read asynchronously before waiting, so a full pipe cannot stall the child.
            Dim output As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            ' While the sample runs, this process answers it as the clipboard's owner.
            While pumpClipboard AndAlso Not p.HasExited
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Assert.True(p.WaitForExit(30000))
            ' Trimmed output and exit code, joined by "|".
            Return output.Result.Trim() & "|" & p.ExitCode
        End Using
    End Function

    <Theory, InlineData("bin/SampleConsoleApp.exe", "Imports System"), InlineData("bin/Debug/CommandLineDemo.exe", "using System.Reflection;")> _
    Public Sub ConsoleSampleArguments(ByVal exe As String, ByVal assemblyInfoLine As String)
        ' The last line of the output for argument 0 is checked.
        Dim lines As String() = RunSample(exe, "0").Split(ControlChars.Lf)
        Assert.Equal("Print Pages 1|0", lines.Last())
        ' Valid arguments exit with their own number; "seven" exits with 255.
        Assert.EndsWith("First line of file contains " & assemblyInfoLine & "|3", RunSample(exe, "3"))
        ' The cursor position read here must match what the sample prints.
        Assert.EndsWith(String.Format("Mouse Coordinates: x={0}, y={1}|4", Cursor.Position.X, Cursor.Position.Y), RunSample(exe, "4"))
        Assert.EndsWith("Invalid Command Line argument|255", RunSample(exe, "seven"))
    End Sub

    <Theory, InlineData("bin/SampleConsoleApp.exe"), InlineData("bin/Debug/CommandLineDemo.exe")> _
    Public Sub ConsoleSampleReadsRegistryAndClipboard(ByVal exe As String)
        Const vs71 As String = "SOFTWARE\Microsoft\VisualStudio\7.1"
        ' Sets the value the sample reads for argument 1; the key is deleted in Finally even if
        ' the check fails.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(vs71)
            key.SetValue("InstallDir", "/opt/vs71/")
        End Using
        Try
            Assert.EndsWith("Visual Studio 2003 is installed in /opt/vs71/|1", RunSample(exe, "1"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(vs71)
        End Try
        Clipboard.SetText("copied " & exe)
        Assert.EndsWith("Clipboard contains copied " & exe & "|2", RunSample(exe, "2", True))
    End Sub

    ' ---- ReadmeEXE (011) ----

    <Fact> _
    Public Sub ReadmeExeOpensItsReadmeAndCloses()
        Dim exe As String = Path.Combine(Root, "011_ReadmeEXE/src/bin/Debug/ReadmeEXE.exe")
        Dim readme As String = Path.Combine(Path.GetDirectoryName(exe), "readme.rtf")
        Assert.True(File.Exists(readme))
        ' The log starts empty. XDG_OPEN_LOG points the opener there, and it should receive the
        ' readme's path.
        Dim log As String = TempFile("")
        Dim info As New ProcessStartInfo("mono", Chr(34) & exe & Chr(34)) With {.UseShellExecute = False}
        info.EnvironmentVariables("XDG_OPEN_LOG") = log
        Using p As Process = Process.Start(info)
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
        End Using
        'xdg-open runs on its own
        For waited As Integer = 1 To 100
            If File.ReadAllText(log) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(readme, File.ReadAllText(log).Trim())
    End Sub

    ' ---- ControlSample After (015) ----

    <Fact> _
    Public Sub ControlSampleAfterTestSetsParentCaption()
        Using host As New Form()
            ' The sample is hosted in a plain form, so Test has a parent window whose caption it
            ' sets.
            Dim sample As New ControlSample_After.ControlSample_After()
            host.Controls.Add(sample)
            host.Show()
            sample.Test()
            Assert.Equal("New caption for window", host.Text)
        End Using
    End Sub

End Class

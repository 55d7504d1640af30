' Runs a target assembly under code access security restrictions chosen by a compiled test script,
' and records what happens in a report. RunTestSlave is the entry point inside the test domain. It
' reads its settings from AppDomain data, loads the script, applies PermitOnly or Deny, and tries
' to load the target under those restrictions. It then dispatches to RunEntryPointTest,
' RunFormTest or RunTest, based on the file extension and GetAssemblyKind. Executables and form
' hosts run on their own STA thread, which stores its failures in consoleException for the waiting
' caller to report or rethrow. A WatchDog thread bounds the whole run by the configured timeouts,
' and most restricted steps end with CodeAccessPermission.RevertAll in a Finally block.
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Runs a tested assembly inside the test AppDomain with the permissions
''' requested by the test script applied, and reports the results.
''' </summary>
Partial Module SecurityTestingModule

    <DoNotObfuscate()> Public m_CommandLineInfo As CommandLineInfo
    <DoNotObfuscate()> Private CurrentLoadedAssembly As Assembly
    ''' <summary>
    ''' Created fresh by RunFormTest and RunEntryPointTest before they start the STA thread. The
    ''' thread sets it once its handlers are attached, so the caller never polls a thread that is
    ''' not ready yet.
    ''' </summary>
    Private threadStarted As ManualResetEvent
    ''' <summary>
    ''' Written by the STA thread's Catch blocks and by OnThreadException, then read and cleared by
    ''' the waiting thread. If it is still set when the caller finishes, the caller rethrows it.
    ''' </summary>
    Private consoleException As Exception
    Private testedAssemblyKind As AssemblyKind
    ''' <summary>
    ''' Nonzero only while an executable or form thread is running. OnTimerTick uses it to choose
    ''' between the two timer delegate paths.
    ''' </summary>
    Friend ExecThreadId As Integer
    Friend ForegroundThreadId As Integer
    Friend ConsoleThreadId As Integer
    Friend SpareCount As Integer
    <DoNotObfuscate()> Private CompilerTool As TestScriptCompiler
    Private ReportWriter As CasReportWriter
    <DoNotObfuscate()> Public newAppDomain As AppDomain
    Private callbackException As Exception
    ''' <summary>
    ''' Ends the RunAppDomainWorker loop. The worker checks it again after each wake-up, so a stop
    ''' request made through waitingIdle does not run Main.
    ''' </summary>
    Friend StopRequested As Boolean
    Friend SpareFlag As Boolean
    Friend SpareIndex As Integer
    Private TestScript As Object
    ''' <summary>
    ''' When True, RunTest calls the script's test method without applying or reverting the policy
    ''' permissions around it.
    ''' </summary>
    Friend KeepPermissions As Boolean
    Private TestMethod As MethodInfo
    Friend MainReport As CasReportWriter
    ''' <summary>
    ''' Created before the watchdog thread starts, because WatchDog waits on it. RunTestSlave sets
    ''' it in its Finally block so the watchdog returns early.
    ''' </summary>
    Private WatchDogEvent As ManualResetEvent
    ''' <summary>
    ''' The host form created on the form thread. Controls under test are added to it. It is Nothing
    ''' whenever RunFormThread's message loop is not running.
    ''' </summary>
    Friend TestForm As DummyForm

    Private Declare Auto Function RegisterWindowMessage Lib "user32" (ByVal lpString As String) As Integer

    ''' <summary>
    ''' Starts signalled, so a wait that is not preceded by a Reset returns at once.
    ''' OnApplicationIdle sets it again.
    ''' </summary>
    Private applicationIdle As ManualResetEvent = New ManualResetEvent(True)
    ''' <summary>
    ''' waitingIdle and calledIdle form a handshake with RunAppDomainWorker: each signal of
    ''' waitingIdle asks for one call of Main, and calledIdle reports that the call finished,
    ''' whether or not it failed.
    ''' </summary>
    Private waitingIdle As ManualResetEvent = New ManualResetEvent(False)
    Private calledIdle As ManualResetEvent = New ManualResetEvent(False)
    Friend Policy As New CasTestUtility

    ''' <summary>
    ''' Waits for requests and runs Main in the test AppDomain until asked to stop.
    ''' </summary>
    Public Sub RunAppDomainWorker()
        ' RunTestSlave later replaces this value with the one stored in the domain data.
        ForegroundThreadId = AppDomain.GetCurrentThreadId()

        Do Until StopRequested
            waitingIdle.WaitOne()
            ' Both events are manual-reset, so this reset makes the next loop pass wait for a
            ' fresh request instead of running again at once.
            waitingIdle.Reset()

            Try
                ' DoCallBack runs Main inside newAppDomain on this thread and blocks until it
                ' returns.
                If Not StopRequested Then newAppDomain.DoCallBack(AddressOf Main)
            Catch ex As Exception
                ' The failure is kept for the requester rather than ending the loop, so the worker
                ' survives a failing call.
                callbackException = ex
            End Try
            ' Set on success and on failure alike, so whoever is waiting on calledIdle is always
            ' released.
            calledIdle.Set()
        Loop
    End Sub

    ''' <summary>
    ''' Empty handler that RunTestSlave attaches to SystemEvents.LowMemory.
    ''' </summary>
    Friend Sub IgnoreEvent(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Writes to ReportWriter, not MainReport, so it needs ReportWriter to have been assigned.
    ''' </summary>
    Public Sub ReportException(ByVal ex As Exception, ByVal message As String, ByVal eventSource As String)

        ReportWriter.AddTestException(message, ex, eventSource)

    End Sub

    Public Sub DoNothing()
    End Sub

    '''<summary>
    ''' Entry point for the security testing run, called from within the test
    ''' appdomain.
    '''</summary>
    Public Sub RunTestSlave()
        ' OnDomainUnload is empty. OnUnhandledException sends unhandled exceptions in this domain
        ' to MainReport.
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf OnDomainUnload
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        'Enable basic logging including security failures on load.
        MainReport = New CasReportWriter(New MemoryStream())
        ' Must exist before WatchDogThread starts, because WatchDog waits on it straight away.
        WatchDogEvent = New ManualResetEvent(False)
        AddHandler SystemEvents.LowMemory, AddressOf IgnoreEvent

        ' This watch-dog runs in another thread. Its job is to abort the test
        ' if it does not finish within the allowed time.
        Dim WatchDogThread As New Thread(AddressOf WatchDog)

        ' The Finally block below always stops the watchdog and saves the report, even when the
        ' test throws.
        Try
            WatchDogThread.Start()

            Dim strFullTarget As String
            Dim fi As FileInfo
            Dim strExt As String
            Try
                ' If reading the path or building the FileInfo throws, fi stays Nothing and the
                ' run fails with NoTestAssembly. A well-formed path to a missing file does not
                ' throw here; it fails later at LoadFrom.
                strFullTarget = m_CommandLineInfo.AssemblyToTest
                fi = New FileInfo(strFullTarget)
                strExt = LCase(fi.Extension)
            Catch
                If fi Is Nothing OrElse fi.Exists = False Then
                    Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestAssembly)
                End If
            End Try

            ' CInt turns a missing entry (Nothing) into 0.
            ForegroundThreadId = CInt(AppDomain.CurrentDomain.GetData("ForegroundThreadId"))
            ConsoleThreadId = CInt(AppDomain.CurrentDomain.GetData("ConsoleThreadId"))

            Dim scriptAssemblyPath As String

            ' ScriptAssembly must be present in the domain data; calling ToString on a missing
            ' entry throws.
            scriptAssemblyPath = AppDomain.CurrentDomain.GetData("ScriptAssembly").ToString

            MainReport._scriptAssemblyPath = scriptAssemblyPath

            ' Every later step depends on this script object: its permission tables, its optional
            ' test method and the Policy it receives.
            TestScript = TestScriptCompiler.LoadTestScript(scriptAssemblyPath, Policy)

            Dim denyPerm As Object
            Dim setPerm As Object

            'retrieve permissions to use before test assembly is loaded.
            denyPerm = AppDomain.CurrentDomain.GetData("DenyPermissionKey")
            setPerm = AppDomain.CurrentDomain.GetData("ApplyPermissionSetKey")

            If denyPerm IsNot Nothing Then
                ' The cast requires the chosen deny entry to be a CodeAccessPermission. The
                ' permission-set argument is left Nothing, and the key itself is passed too.
                Policy.dx(CType(TestScriptCompiler.GetDenyPermissions(TestScript)(denyPerm), CodeAccessPermission), Nothing, denyPerm)
            End If

            If setPerm IsNot Nothing Then
                ' The same call as above with the roles swapped: the selected entry must be a
                ' PermissionSet, and the single-permission argument is Nothing.
                Policy.dx(Nothing, CType(TestScriptCompiler.GetApplyPermissionSets(TestScript)(setPerm), PermissionSet), setPerm)
            End If

            ' Records the chosen permissions and the mode before anything of the target runs, so
            ' the report states the conditions even if loading fails.
            MainReport.AddSecuritySetting(Policy.ApplyPermission, IIf(Policy.UsePermitOnly, "PermitOnly", "Deny").ToString())

            Dim param As Object
            Dim paramStr As String = Nothing
            ' Param is optional. paramStr stays Nothing when it is absent, and that later decides
            ' whether RunTest has anything to call.
            param = AppDomain.CurrentDomain.GetData("Param")
            If param IsNot Nothing Then
                paramStr = param.ToString
            End If

            ' Now set the permissions desired by the script
            If (Policy.UsePermitOnly) Then
                ' Applied to this frame so that the LoadFrom below runs under the script's
                ' restrictions.
                Policy.ApplyPermission.PermitOnly()
            Else
                Policy.ApplyPermission.Deny()
            End If

            'Attempt a load of the tested assembly here with the permissions applied
            Dim LoadedAssembly As Assembly
            ' A load that is refused under restriction is a test finding, not a fatal error. It is
            ' recorded as the LoadWithSecurity result and the run goes on.
            Try
                LoadedAssembly = Assembly.LoadFrom(strFullTarget)
            Catch ex As Exception
                MainReport.AddTestResult("LoadWithSecurity", ex, "LoadWithSecurityComment")
            End Try

            ' Removes the restriction so the unrestricted reload, and the tester's own work, run
            ' with full permissions.
            CodeAccessPermission.RevertAll()

            ' LoadedAssembly is Nothing only when the restricted load failed. The second load has
            ' no Catch, so a file that cannot load at all ends the run here.
            If LoadedAssembly Is Nothing Then
                ' Load again without the restrictions
                LoadedAssembly = Assembly.LoadFrom(strFullTarget)
            End If

            testedAssemblyKind = GetAssemblyKind(LoadedAssembly)
            ' Test methods declared by the script take precedence over Param in RunTest.
            TestMethod = TestScriptCompiler.FindTestMethod(TestScript, KeepPermissions)

            ' An .exe with an entry point runs as a program on its own thread. Without one, it
            ' falls back to RunTest, but only if there is a Param or a script test method to call.
            If strExt = ".exe" Then

                If LoadedAssembly.EntryPoint IsNot Nothing Then
                    RunEntryPointTest(LoadedAssembly, paramStr)
                Else
                    MainReport.AddProgressNote("NoEntryPoint")
                    If paramStr IsNot Nothing OrElse TestMethod IsNot Nothing Then
                        RunTest(LoadedAssembly, paramStr)
                    Else
                        MainReport.AddProgressNote("NoMethodToCall")
                    End If
                End If
            Else

                ' Forms and controls run in a form thread, everything else directly.
                Select Case testedAssemblyKind
                    ' Libraries with public Form or UserControl types need a form thread, and even
                    ' then only when something is named to call. Every other library goes straight
                    ' to RunTest.
                    Case AssemblyKind.UserControl, AssemblyKind.Form
                        If paramStr IsNot Nothing OrElse TestMethod IsNot Nothing Then
                            RunFormTest(LoadedAssembly, paramStr)
                        Else
                            MainReport.AddProgressNote("NoMethodToCall")
                        End If
                    Case Else
                        RunTest(LoadedAssembly, paramStr)
                End Select

            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Order matters here. Signalling the event first lets WatchDog return, Join waits for
            ' it, and only then is the event closed and the report saved under SlaveReport for the
            ' creating domain to read.
            WatchDogEvent.Set()
            WatchDogThread.Join()
            WatchDogEvent.Close()
            MainReport.SaveToAppDomain("SlaveReport")

            Try
                ' Reflects into SystemEvents' non-public static systemEvents field and calls its
                ' non-public Dispose method. Any failure is swallowed, so this step is
                ' best-effort.
                Dim eventsInstance As Object = GetType(SystemEvents).InvokeMember("systemEvents", BindingFlags.GetField Or BindingFlags.NonPublic Or BindingFlags.Static, Nothing, Nothing, Nothing)
                eventsInstance.GetType().InvokeMember("Dispose", BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, eventsInstance, Nothing)
            Catch LowLevelException As Exception
            End Try

            ' A collection followed by waiting for finalizers runs pending finalizers of the
            ' test's objects before the slave returns.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try
    End Sub

    ''' <summary>
    ''' Called on a thread-pool thread every 100 ms by the timer RunTest creates.
    ''' </summary>
    Public Sub OnTimerTick(ByVal state As Object)
        ' Prevent reentry while a previous tick is still running.
        Static reentryFlag As Boolean
        ' The static flag is shared by all calls, so a tick that arrives while the previous one is
        ' still running returns without doing anything.
        If (reentryFlag) Then Exit Sub

        reentryFlag = True
        Try
            ' A running executable or form thread has set ExecThreadId, so the asynchronous
            ' delegate path is used. Otherwise the delegate is invoked directly on the timer
            ' thread.
            If ExecThreadId <> 0 Then
                AssertedUtilities.af()
                Policy.InvokeAsyncTimerDelegate()
            Else
                Policy.InvokeTimerDelegate()
            End If
        Catch ex As Exception
            ' Just record the timer exception
            MainReport.AddTestResult("ErrorInTimerCall", ex, Nothing)
        Finally
            ' Cleared in the Finally block so that a failing tick does not block every later tick.
            reentryFlag = False
        End Try
    End Sub

    Public Sub OnDomainUnload(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Runs the script's test method, or the method named by param.
    ''' </summary>
    ''' <param name="LoadedAssembly">Assembly to test</param>
    ''' <param name="param">Class and method to call</param>
    Public Sub RunTest(ByVal LoadedAssembly As Assembly, ByVal param As String, Optional ByVal usingThreadException As Boolean = False)
        Dim controlClass As Type

        ' A script test method wins over param. Param is parsed only when the script supplies no
        ' test method.
        If TestMethod IsNot Nothing Then
            Dim timer As System.Threading.Timer

            ' KeepPermissions skips both this step and the matching RevertAll in the Finally
            ' block.
            If Not KeepPermissions Then
                If Policy.UsePermitOnly Then
                    Policy.ApplyPermission.PermitOnly()
                Else
                    Policy.ApplyPermission.Deny()
                End If
            End If

            Try
                ' A due time of 0 fires the first tick at once, and ticks repeat every 100 ms
                ' until the timer is disposed.
                timer = New System.Threading.Timer(New TimerCallback(AddressOf OnTimerTick), Nothing, 0, 100)

                If testedAssemblyKind = AssemblyKind.UserControl Or testedAssemblyKind = AssemblyKind.Form Then
                    ' Run on the form thread.
                    AssertedUtilities.af(New TestRequest(TestMethod, TestScript, New Object() {LoadedAssembly, Policy}))
                Else
                    ' The script's test method must accept (Assembly, CasTestUtility); the target
                    ' assembly and Policy are passed in that order.
                    TestMethod.Invoke(TestScript, New Object() {LoadedAssembly, Policy})
                End If

            Catch ex As Exception
                Throw ex
            Finally
                ' The delegate is cleared before the timer is disposed, because disposing a Timer
                ' does not wait for a callback that is already running.
                Policy.SetTimerDelegate(Nothing)

                timer.Dispose()
                timer = Nothing

                If Not KeepPermissions Then
                    ' Restore security
                    CodeAccessPermission.RevertAll()
                End If
            End Try

        Else
            If param IsNot Nothing Then

                Dim indexOfPeriod As Integer
                Dim typeName As String
                Dim methodName As String

                ' The text after the last dot is taken as the method name. For example,
                ' "Ns.Widget.Run" gives type "Ns.Widget" and method "Run".
                indexOfPeriod = param.LastIndexOf("."c)
                If (indexOfPeriod < 0) Then
                    typeName = param
                    methodName = Nothing
                Else
                    typeName = param.Substring(0, indexOfPeriod)
                    methodName = param.Substring(indexOfPeriod + 1)
                End If

                ' GetType is case-insensitive and throws on failure. For "Ns.Widget", the first
                ' try looks for type "Ns". When that throws, the whole string is used as the type
                ' with no method. If that also fails, the exception leaves RunTest.
                Try
                    controlClass = LoadedAssembly.GetType(typeName, True, True)
                Catch ex As Exception
                    controlClass = LoadedAssembly.GetType(param, True, True)
                    typeName = param
                    methodName = Nothing
                End Try

                If controlClass.IsSubclassOf(GetType(Control)) Then
                    RunTestMethodOnType(LoadedAssembly, methodName, controlClass)
                Else
                    RunTestMethodOnType(LoadedAssembly, methodName, controlClass)
                End If

            End If
        End If

    End Sub

    Public Sub RunTestMethodOnType(ByVal LoadedAssembly As Assembly, ByVal methodName As String, ByVal controlType As Type)
        Dim controlInstance As Object
        Dim ctrlMethod As TestAction
        Dim invokeByReflection As Boolean
        Dim useFormThread As Boolean

        ' Form and UserControl assemblies route every call through AssertedUtilities.af rather
        ' than calling directly.
        If testedAssemblyKind = AssemblyKind.Form OrElse testedAssemblyKind = AssemblyKind.UserControl Then
            useFormThread = True
        End If

        Dim createRequest As TestRequest
        Dim controlMethod As MethodInfo

        ' In VB, Nothing compares equal to "", so a missing method name takes the Else branch,
        ' which only creates an instance.
        If methodName <> "" Then

            ' Finds static or instance methods of any visibility. An overloaded name makes
            ' GetMethod throw AmbiguousMatchException.
            controlMethod = controlType.GetMethod(methodName, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)

            If controlMethod Is Nothing Then
                MainReport.AddTestResult("NoMethodAccess", CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.MissingMethod, New String() {methodName}), Nothing)
                Exit Sub
            End If

            ' Only a parameterless Sub can bind to TestAction. Anything that returns a value or
            ' takes parameters is called through MethodInfo.Invoke with no arguments.
            If controlMethod.ReturnType.Name <> "Void" OrElse controlMethod.GetParameters.Length > 0 Then
                invokeByReflection = True
            End If

            If controlMethod.IsStatic Then
                If invokeByReflection = False Then
                    ctrlMethod = CType(System.Delegate.CreateDelegate(GetType(TestAction), controlMethod), TestAction)
                End If

                If (Policy.UsePermitOnly) Then
                    Policy.ApplyPermission.PermitOnly()
                Else
                    Policy.ApplyPermission.Deny()
                End If

                Try
                    ' Static routine, so just invoke here
                    If useFormThread Then
                        ' controlInstance is still Nothing here, which suits a static method.
                        AssertedUtilities.af(New TestRequest(ctrlMethod, controlMethod, controlInstance))
                    ElseIf invokeByReflection Then
                        controlMethod.Invoke(Nothing, Nothing)
                    Else
                        ctrlMethod.DynamicInvoke(Nothing)
                    End If
                Catch ex As MemberAccessException
                    ' A method that security does not permit accessing
                    If invokeByReflection And Not (SystemHelpers.HasUserStackFrame(ex)) Then
                        MainReport.AddTestResult("NoMethodAccess", ex, "NoMethodAccessComment")
                    End If

                Catch exGeneralErr As Exception
                    Throw exGeneralErr
                Finally

                    CodeAccessPermission.RevertAll()
                End Try

                ' A static method needs no instance, so the instance-creation code below is
                ' skipped.
                Exit Sub

            Else

                If controlType.IsSubclassOf(GetType(Form)) Then

                    ' Use the active form if it is of the tested type
                    If Not (Form.ActiveForm Is Nothing) AndAlso Form.ActiveForm.GetType.Equals(controlType) Then
                        controlInstance = Form.ActiveForm
                    Else
                        If (Policy.UsePermitOnly) Then
                            Policy.ApplyPermission.PermitOnly()
                        Else
                            Policy.ApplyPermission.Deny()
                        End If

                        Try
                            createRequest = New TestRequest(LoadedAssembly, controlType.FullName, 5)
                            AssertedUtilities.af(createRequest)
                            ' The created object is read back from the request's State. Show is
                            ' then invoked on it by name, through the same call.
                            controlInstance = createRequest.State

                            AssertedUtilities.af(New TestRequest(controlInstance, "Show", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing))
                        Catch ex As Exception
                            Throw ex
                        Finally

                            CodeAccessPermission.RevertAll()
                        End Try
                        ' Pumps this thread's pending window messages after the restriction is
                        ' reverted.
                        Application.DoEvents()
                    End If

                Else

                    If (Policy.UsePermitOnly) Then
                        Policy.ApplyPermission.PermitOnly()
                    Else
                        Policy.ApplyPermission.Deny()
                    End If

                    Try
                        ' Controls are hosted on TestForm, which exists only while RunFormThread
                        ' is running. Plain classes, and controls with no host form, are created
                        ' directly through CreateInstance.
                        If controlType.IsSubclassOf(GetType(Control)) AndAlso TestForm IsNot Nothing Then

                            createRequest = New TestRequest(LoadedAssembly, controlType.FullName, 5)
                            AssertedUtilities.af(createRequest)

                            controlInstance = createRequest.State

                            AssertedUtilities.af(New TestRequest(TestForm.Controls, "Add", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, New Object() {controlInstance}))
                            AssertedUtilities.af(New TestRequest(controlInstance, "Show", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Instance, Nothing))
                        Else
                            controlInstance = CreateInstance(LoadedAssembly, controlType)
                        End If
                    Catch ex As Exception
                        Throw ex
                    Finally
                        CodeAccessPermission.RevertAll()

                    End Try
                End If

            End If

            If invokeByReflection = False Then
                ' Binds an open TestAction delegate to the chosen instance by method name. This
                ' works only for the parameterless Sub methods selected by the test above.
                ctrlMethod = CType(System.Delegate.CreateDelegate(GetType(TestAction), controlInstance, controlMethod.Name), TestAction)
            End If

            If (Policy.UsePermitOnly) Then
                Policy.ApplyPermission.PermitOnly()
            Else
                Policy.ApplyPermission.Deny()
            End If

            Try
                If useFormThread Then
                    AssertedUtilities.af(New TestRequest(ctrlMethod, controlMethod, controlInstance))
                ElseIf invokeByReflection = True Then
                    controlMethod.Invoke(controlInstance, Nothing)
                Else
                    ctrlMethod.DynamicInvoke(Nothing)
                End If
            Catch ex As MemberAccessException
                ' A method that security does not permit accessing
                If invokeByReflection And Not (SystemHelpers.HasUserStackFrame(ex)) Then
                    MainReport.AddTestResult("NoMethodAccess", ex, "NoMethodAccessComment")
                End If

            Catch exGeneralErr As Exception
                Throw exGeneralErr
            Finally

                CodeAccessPermission.RevertAll()
            End Try
        Else
            ' With no method named, only construction is tested: the constructor runs under the
            ' restriction, and the object is discarded.
            If (Policy.UsePermitOnly) Then
                Policy.ApplyPermission.PermitOnly()
            Else
                Policy.ApplyPermission.Deny()
            End If
            Try
                If controlType.IsSubclassOf(GetType(Control)) Then
                    createRequest = New TestRequest(LoadedAssembly, controlType.FullName, 5)
                    AssertedUtilities.af(createRequest)
                Else
                    CreateInstance(LoadedAssembly, controlType)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                CodeAccessPermission.RevertAll()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Create an instance with the test permissions applied
    ''' </summary>
    ''' <param name="assemblyContainingType"></param>
    ''' <param name="controlType"></param>
    Public Function CreateInstance(ByVal assemblyContainingType As Assembly, ByVal controlType As Type) As Object

        ' Activator.CreateInstance needs a public parameterless constructor and throws
        ' MissingMethodException if there is none.
        If (Policy.UsePermitOnly) Then
            Policy.ApplyPermission.PermitOnly()
        Else
            Policy.ApplyPermission.Deny()
        End If
        Dim ret As Object = Activator.CreateInstance(controlType)
        CodeAccessPermission.RevertAll()
        Return ret
    End Function

    Public Sub RunExecutableThread()

        ' While this is nonzero, OnTimerTick takes its asynchronous path.
        ExecThreadId = AppDomain.GetCurrentThreadId()
        Dim filter As IMessageFilter

        ' Only executables that contain a Form get the message filter and the idle and
        ' thread-exception handlers. A console executable just runs.
        If testedAssemblyKind = AssemblyKind.Form Then
            ' applicationIdle starts out signalled. It is reset here so RunEntryPointTest waits
            ' for this program's first Idle event rather than returning at once.
            applicationIdle.Reset()
            filter = New PermissionInvoker
            AddHandler Application.ThreadException, AddressOf OnThreadException
            Application.AddMessageFilter(filter)
            AddHandler Application.Idle, AddressOf OnApplicationIdle
        End If

        ' Signalled before ExecuteAssembly, which blocks for the program's whole lifetime;
        ' RunEntryPointTest waits on this signal.
        threadStarted.Set()

        Try

            If (Policy.UsePermitOnly) Then
                Policy.ApplyPermission.PermitOnly()
            Else
                Policy.ApplyPermission.Deny()
            End If
            ' Runs the target's entry point in this domain on this thread, with no arguments,
            ' under the applied restriction.
            AppDomain.CurrentDomain.ExecuteAssembly(CurrentLoadedAssembly.Location, Nothing, Nothing)
        Catch ex As TargetInvocationException
            consoleException = ex
        Catch ex As Exception
            consoleException = ex
        Finally
            ' Cleared before the permissions are reverted, so OnTimerTick goes back to its direct
            ' path as soon as the program ends.
            ExecThreadId = 0
            CodeAccessPermission.RevertAll()

            If testedAssemblyKind = AssemblyKind.Form Then
                Application.RemoveMessageFilter(filter)
                RemoveHandler Application.ThreadException, AddressOf OnThreadException
                RemoveHandler Application.Idle, AddressOf OnApplicationIdle
            End If
        End Try
    End Sub

    Public Sub RunFormThread()
        ' Hosts a DummyForm message loop, so library forms and controls can be created and called
        ' on an STA thread.
        Dim filter As IMessageFilter = New PermissionInvoker

        ExecThreadId = AppDomain.GetCurrentThreadId()

        Application.AddMessageFilter(filter)

        Try
            AddHandler Application.ThreadException, AddressOf OnThreadException
            AddHandler Application.Idle, AddressOf OnApplicationIdle

            applicationIdle.Reset()
            ' Signalled after the handlers are attached and applicationIdle is reset, but before
            ' Application.Run, which blocks until the form's message loop ends.
            threadStarted.Set()

            ' Created on this thread, so the form and any controls added to it belong to this
            ' thread's message loop.
            TestForm = New DummyForm

            Application.Run(TestForm)

        Catch ex As TargetInvocationException
            consoleException = ex
        Catch ex As Exception
            consoleException = ex
        Finally
            ' Cleared once the loop ends, so RunTestMethodOnType stops hosting controls on a
            ' closed form.
            TestForm = Nothing

            Application.RemoveMessageFilter(filter)
            RemoveHandler Application.Idle, AddressOf OnApplicationIdle
            RemoveHandler Application.ThreadException, AddressOf OnThreadException

            ExecThreadId = 0
        End Try
    End Sub

    Public Sub WatchDog()
        ' Returns as soon as the test run signals that it is done.
        If WatchDogEvent.WaitOne(m_CommandLineInfo.TimeoutTest + m_CommandLineInfo.TimeoutExec + 1000, False) Then
            Exit Sub
        End If

        ' The test is hung, for instance in a constructor or an infinite loop,
        ' so abort the tested assembly.
        MainReport.AddProgressNote("WatchDog1")
        ' A hung run is recorded before the requests below are made.
        AssertedUtilities.eu()
        AssertedUtilities.af(New TestRequest(CurrentLoadedAssembly, Nothing, 1))
        AssertedUtilities.ew()

        ' Grace period after the requests. The method returns whether or not the event is
        ' signalled.
        If WatchDogEvent.WaitOne(m_CommandLineInfo.TimeoutExec + 1000, False) Then
            Exit Sub
        End If
    End Sub

    Public Sub RunFormTest(ByVal LoadedAssembly As Assembly, ByVal param As String)

        CurrentLoadedAssembly = LoadedAssembly

        Dim staThread As Thread
        Dim maxidleLoop As Integer
        ' One poll per 100 ms within TimeoutExec. For example, 5000 ms gives 50 polls, and CInt
        ' rounds a fractional count to even.
        maxidleLoop = CInt(m_CommandLineInfo.TimeoutExec / 100)

        threadStarted = New ManualResetEvent(False)

        staThread = New Thread(AddressOf RunFormThread)
        ' Windows Forms needs a single-threaded apartment, and the state must be set before Start.
        staThread.ApartmentState = ApartmentState.STA
        staThread.Start()
        ' When this returns, the form thread has attached its Idle handler and reset
        ' applicationIdle, so the next wait really waits for that loop's first Idle.
        threadStarted.WaitOne()

        applicationIdle.WaitOne(m_CommandLineInfo.TimeoutExec, False)

        ' After the idle wait, this polls until a form is active and has a window handle. The
        ' total wait can therefore approach twice TimeoutExec.
        Do While (Form.ActiveForm Is Nothing OrElse Not Form.ActiveForm.IsHandleCreated) AndAlso maxidleLoop > 0
            maxidleLoop -= 1
            Thread.Sleep(100)
        Loop

        ' A form thread that has already failed gets no test call; its exception is reported as
        ' EntryPointException instead.
        If consoleException Is Nothing Then

            Try
                RunTest(LoadedAssembly, param)
            Catch ex As Exception
                MainReport.AddTestException("TestResult", ex, Nothing)
            End Try

            Try
                ' Gives the form thread 100 ms to finish. If it is still running, a request is
                ' passed to AssertedUtilities.af, and any exception from that is ignored.
                If Not staThread.Join(100) Then
                    AssertedUtilities.af(New TestRequest(LoadedAssembly, Nothing, 3))
                End If

            Catch

            End Try

        Else
            MainReport.AddTestException("EntryPointException", consoleException, Nothing)
            consoleException = Nothing
        End If

        ' Now end the thread
        If Not staThread.Join(m_CommandLineInfo.TimeoutTest) Then
            MainReport.AddProgressNote("ExeTestTime")
            AssertedUtilities.eu()

            AssertedUtilities.af(New TestRequest(LoadedAssembly, Nothing, 1))
            AssertedUtilities.ew()

            ' Last resort on a hang
            If Not staThread.Join(m_CommandLineInfo.TimeoutExec) Then
                staThread.Abort()
            End If
        End If

        ' Set only if the form thread failed after the check above. It is rethrown to
        ' RunTestSlave.
        If consoleException IsNot Nothing Then
            Throw (consoleException)
        End If

    End Sub

    Public Sub RunEntryPointTest(ByVal LoadedAssembly As Assembly, ByVal param As String)

        CurrentLoadedAssembly = LoadedAssembly

        threadStarted = New ManualResetEvent(False)

        Dim staThread As New Thread(AddressOf RunExecutableThread)
        staThread.ApartmentState = ApartmentState.STA
        staThread.Start()
        threadStarted.WaitOne()

        Dim maxidleLoop As Integer
        ' The same budget as in RunFormTest: TimeoutExec divided into 100 ms polls.
        maxidleLoop = CInt(m_CommandLineInfo.TimeoutExec / 100)
        If testedAssemblyKind = AssemblyKind.Form Then

            ' Form executables reset applicationIdle in RunExecutableThread, so this waits for the
            ' program's first Idle.
            applicationIdle.WaitOne(m_CommandLineInfo.TimeoutExec, False)
            Do While (Form.ActiveForm Is Nothing OrElse Not Form.ActiveForm.IsHandleCreated) AndAlso maxidleLoop > 0
                maxidleLoop -= 1
                Thread.Sleep(100)
            Loop

        Else
            ' Sleep until the executable goes idle or ends.
            Dim t As Thread
            t = staThread
            ' A console program counts as idle once its thread is blocked or has ended. Because
            ' these are exact equality tests on ThreadState flags, a combined state matches none
            ' of them.
            Do Until t.ThreadState = System.Threading.ThreadState.WaitSleepJoin OrElse t.ThreadState = System.Threading.ThreadState.Stopped OrElse t.ThreadState = System.Threading.ThreadState.Aborted OrElse maxidleLoop <= 0
                maxidleLoop -= 1
                Thread.Sleep(100)
            Loop
            t = Nothing
            If maxidleLoop <= 0 Then
                MainReport.AddProgressNote("Executable did not enter the idle state within allocated time.")
            End If
        End If

        If consoleException Is Nothing Then

            Try
                If testedAssemblyKind = AssemblyKind.Form Then
                    RunTest(LoadedAssembly, param)

                Else
                    RunTest(LoadedAssembly, param)
                End If
            Catch ex As Exception
                MainReport.AddTestException("TestResult", ex, Nothing)
                ' The program thread may have failed while RunTest was running. That failure is
                ' reported separately as UnhandledInMethodCall and then cleared, so it is not
                ' rethrown.
                If consoleException IsNot Nothing Then
                    MainReport.AddTestException("TestResult", consoleException, "UnhandledInMethodCall")
                    consoleException = Nothing
                End If
            End Try

            If testedAssemblyKind = AssemblyKind.Form Then
                Try
                    ' Only form executables get the 100 ms join and the request that follows. A
                    ' console program is left to the final join.
                    If Not staThread.Join(100) Then
                        AssertedUtilities.af(New TestRequest(LoadedAssembly, Nothing, 3))
                    End If

                Catch

                End Try
            End If

        Else
            MainReport.AddTestException("EntryPointException", consoleException, Nothing)
            consoleException = Nothing

        End If

        ' Now end the thread
        If Not staThread.Join(m_CommandLineInfo.TimeoutTest) Then
            MainReport.AddProgressNote("ExeTestTime")
            AssertedUtilities.ew()
            AssertedUtilities.af(New TestRequest(LoadedAssembly, Nothing, 1))
            AssertedUtilities.eu()
            If Not staThread.Join(m_CommandLineInfo.TimeoutExec) Then

                staThread.Abort()

            End If
        End If

        ' Anything left here came from the program thread after the test ran. It is rethrown to
        ' RunTestSlave.
        If consoleException IsNot Nothing Then
            Throw (consoleException)
        End If

    End Sub

    Public Sub EmptyHook()
    End Sub

    Private Function GetAssemblyKind(ByVal assemblyToCheck As Assembly) As AssemblyKind

        Dim t As Type

        Dim exportedTypes() As Type
        ' Only public types are examined. An assembly that contains both forms and user controls
        ' is classified as Form, because forms are checked first.
        exportedTypes = assemblyToCheck.GetExportedTypes
        If exportedTypes Is Nothing Then
            Return AssemblyKind.Other
        End If

        For Each t In exportedTypes
            If t.IsSubclassOf(GetType(Form)) Then
                Return AssemblyKind.Form
            End If
        Next

        For Each t In exportedTypes
            If t.IsSubclassOf(GetType(UserControl)) Then
                Return AssemblyKind.UserControl
            End If
        Next

        Return AssemblyKind.Other

    End Function

    Public Sub OnApplicationIdle(ByVal sender As Object, ByVal e As EventArgs)
        ' The event is manual-reset, so once set it stays set until a form thread resets it again.
        applicationIdle.Set()
    End Sub

    Public Sub OnThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        ' Stores the exception for the waiting thread and ends this thread's message loop, so
        ' Application.Run or the program's entry point can return.
        consoleException = e.Exception
        Application.ExitThread()

    End Sub

    ''' <summary>
    ''' Exceptions that kill app domains end up here.
    ''' </summary>
    Public Sub UnhandledExceptionEventHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' Thread aborts with an empty stack trace are skipped. Everything else is written to
        ' ReportWriter, using the exception message as the result name.
        Dim ex As Exception = CType(e.ExceptionObject, Exception)

        'Ignore a ThreadAbortException without a stack trace
        If (TypeOf ex Is ThreadAbortException) AndAlso _
            ex.StackTrace = "" Then Exit Sub

        ReportWriter.AddTestResult(ex.Message, ex, Nothing)

    End Sub

    ''' <summary>
    ''' Attached by RunTestSlave. Each unhandled exception in the test domain becomes a MainReport
    ''' result named by its message.
    ''' </summary>
    Public Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception
        ex = CType(e.ExceptionObject, Exception)
        MainReport.AddTestResult(ex.Message, ex, Nothing)
    End Sub

    ''' <summary>
    ''' The delegate shape a method must have to be bound directly in RunTestMethodOnType: no
    ''' parameters and no return value.
    ''' </summary>
    Public Delegate Sub TestAction()

    ''' <summary>
    ''' Chosen by GetAssemblyKind. It decides whether calls go through a form thread and whether a
    ''' Form executable gets idle tracking.
    ''' </summary>
    Private Enum AssemblyKind As Integer
        Other = 0
        Form = 1
        UserControl = 2
    End Enum

    Public Delegate Sub UnusedAction()

End Module

Imports System.IO
Imports System.Reflection
Imports System.CodeDom.Compiler

Partial Module SecurityTestingModule

    ''' <summary>Exit code of a run whose report was written.</summary>
    Friend Const ExitSuccess As Integer = 0
    ''' <summary>Exit code of a run stopped by an error (command line, script, assembly, report).</summary>
    Friend Const ExitError As Integer = 1
    ''' <summary>Exit code of a run stopped because no valid licence was found.</summary>
    Friend Const ExitLicenseError As Integer = 2

    ''' <summary>
    ''' Entry point. In the first AppDomain it runs every test of the script, each in an AppDomain
    ''' of its own, and writes the report; RunAppDomainWorker calls it back in each test's
    ''' AppDomain, where it runs RunTestSlave.
    ''' </summary>
    Public Sub Main()
        Dim args() As String = Environment.GetCommandLineArgs()
        Dim exitCode As Integer = ExitSuccess

        If AppDomain.CurrentDomain.GetData("ScriptAssembly") IsNot Nothing Then
            ' In a test's AppDomain: the command line is read again, as module fields are per
            ' AppDomain.
            m_CommandLineInfo = New CommandLineInfo(CType(New ArrayList(args).GetRange(1, args.Length - 1).ToArray(GetType(String)), String()), Environment.CommandLine)
            RunTestSlave()
            Return
        End If

        Try
            m_CommandLineInfo = New CommandLineInfo(CType(New ArrayList(args).GetRange(1, args.Length - 1).ToArray(GetType(String)), String()), Environment.CommandLine)

            If Not CheckLicense() Then
                exitCode = ExitLicenseError
            Else
                RunTests()
                Console.WriteLine(ReportWriter.ReportPath)
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            If ReportWriter IsNot Nothing Then
                ReportWriter.AddSetupError(ex)
                ReportWriter.Dispose()
            End If
            exitCode = ExitError
        Finally
            AbortFormClass.KillIt()
        End Try

        Environment.Exit(exitCode)
    End Sub

    ''' <summary>
    ''' Compiles the script (or the class template), then runs each test in its own AppDomain and
    ''' writes the report.
    ''' </summary>
    Private Sub RunTests()
        Dim source As String
        Dim language As TestScriptLanguage = TestScriptLanguage.VB
        Dim tests As New ArrayList
        Dim testKinds As New ArrayList
        Dim key As Object
        Dim index As Integer
        Dim worker As Threading.Thread

        ConsoleThreadId = AppDomain.GetCurrentThreadId()
        Try
            SystemHelpers.RegisterConsoleHandler()
        Catch ex As Exception
            ' Without the handler Ctrl+C simply ends the run.
        End Try

        If m_CommandLineInfo.AllowAbort Then
            AbortFormClass.ShowIt()
        End If

        If m_CommandLineInfo.ScriptToTest Is Nothing Then
            ' Class mode: the built-in class template is the script.
            Dim reader As New StreamReader([Assembly].GetExecutingAssembly().GetManifestResourceStream("Ralnorix.CASTester.ClassTemplate.vb"))
            source = reader.ReadToEnd()
            reader.Close()
        Else
            source = File.ReadAllText(m_CommandLineInfo.ScriptToTest)
            If LCase(Path.GetExtension(m_CommandLineInfo.ScriptToTest)) = ".cs" Then
                language = TestScriptLanguage.CS
            End If
        End If

        CompilerTool = New TestScriptCompiler(source, language)
        If CompilerTool.CompilerErrors.HasErrors Then
            For Each compileError As CompilerError In CompilerTool.CompilerErrors
                If Not compileError.IsWarning Then
                    Console.Error.WriteLine(String.Format(CasTesterException.GetLocalizedString("CompilerErrorLine"), _
                        m_CommandLineInfo.ScriptToTest, compileError.Line, compileError.ErrorNumber, compileError.ErrorText))
                    Console.Error.WriteLine(CompilerTool.GetSourceLine(compileError.Line))
                End If
            Next
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.CompilerError)
        End If

        TestScript = CompilerTool.CreateTestScript(Policy)
        If TestScript Is Nothing Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestScriptObject)
        End If
        TestScriptCompiler.ValidateSettings(TestScript)

        ' Every denied permission and every permission set is one test, or only the one named.
        If TestScriptCompiler.GetDenyPermissions(TestScript) IsNot Nothing Then
            For Each key In TestScriptCompiler.GetDenyPermissions(TestScript).Keys
                tests.Add(key)
                testKinds.Add("DenyPermissionKey")
            Next
        End If
        If TestScriptCompiler.GetApplyPermissionSets(TestScript) IsNot Nothing Then
            For Each key In TestScriptCompiler.GetApplyPermissionSets(TestScript).Keys
                tests.Add(key)
                testKinds.Add("ApplyPermissionSetKey")
            Next
        End If
        If m_CommandLineInfo.SingleTest IsNot Nothing Then
            For index = tests.Count - 1 To 0 Step -1
                If tests(index).ToString <> m_CommandLineInfo.SingleTest Then
                    tests.RemoveAt(index)
                    testKinds.RemoveAt(index)
                End If
            Next
            If tests.Count = 0 Then
                Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidSingleTest, New String() {m_CommandLineInfo.SingleTest})
            End If
        End If

        ReportWriter = New CasReportWriter(m_CommandLineInfo)
        ReportWriter._scriptAssemblyPath = CompilerTool.AssemblyPath

        worker = New Threading.Thread(AddressOf RunAppDomainWorker)
        worker.IsBackground = True
        worker.Start()

        For index = 0 To tests.Count - 1
            If StopRequested Then
                ReportWriter.AddProgressNote("RunAborted")
                Exit For
            End If

            ReportWriter.AddTest(TestScriptCompiler.GetTestDescription(TestScript, tests(index)))

            newAppDomain = AppDomain.CreateDomain("CASTest" & index.ToString)
            newAppDomain.SetData("ScriptAssembly", CompilerTool.AssemblyPath)
            newAppDomain.SetData(CStr(testKinds(index)), tests(index))
            newAppDomain.SetData("Param", m_CommandLineInfo.ClassToTest)
            newAppDomain.SetData("ForegroundThreadId", ForegroundThreadId)
            newAppDomain.SetData("ConsoleThreadId", ConsoleThreadId)

            ' The worker thread runs Main in the new AppDomain; a stop request ends it instead.
            callbackException = Nothing
            waitingIdle.Set()
            Do Until calledIdle.WaitOne(100, False) OrElse Not worker.IsAlive
            Loop
            calledIdle.Reset()

            ReportWriter.LoadFromAppDomain("SlaveReport", newAppDomain)
            If callbackException IsNot Nothing Then
                ReportWriter.AddTestException("TestResult", callbackException, Nothing)
            End If
            AppDomain.Unload(newAppDomain)
            newAppDomain = Nothing
        Next

        StopRequested = True
        waitingIdle.Set()

        ReportWriter.AddTestSummary()
        ReportWriter.Dispose()
    End Sub

    ''' <summary>
    ''' Verifies the licence certificate beside the tester. A demo sets SpareFlag and SpareIndex
    ''' (days left); without a valid licence the reason is shown and False returned.
    ''' </summary>
    Private Function CheckLicense() As Boolean
        Dim license As New Ralnorix.MachineLicense.ClientLicense("CASTester10")
        Dim status As Ralnorix.MachineLicense.ValidationStatus = license.VerifyLicense(False)

        If status = Ralnorix.MachineLicense.ValidationStatus.Success OrElse status = Ralnorix.MachineLicense.ValidationStatus.TempSuccess Then
            If license.DemoVersion Then
                SpareFlag = True
                SpareIndex = license.DemoDaysRemaining
            End If
            Return True
        End If

        Console.Error.WriteLine(String.Format(CasTesterException.GetLocalizedString("LicenseError"), license.GetResultDescription(status)))
        Return False
    End Function

End Module

''' <summary>
''' The tester's command line: the test script as the first bare argument, then the switches
''' /AF assembly, /CL=class[.method], /TE=test, /ST=ms, /TT=ms, /AR=True|False and /HR xslt.
''' Errors are raised as CasTesterException of the matching CasTestExceptionTypes.
''' </summary>
<Serializable()> _
Public Class CommandLineInfo

    Private m_AssemblyToTest As String
    Private m_ScriptToTest As String
    Private m_ClassToTest As String
    Private m_SingleTest As String
    Private m_AlternateXSLT As String = ""
    Private m_TimeoutTest As Integer = 5000
    Private m_TimeoutExec As Integer = 1000
    Private m_AllowAbort As Boolean
    Private m_OriginalCommandLine As String

    ''' <summary>
    ''' Parses the arguments (without the program's own name).
    ''' </summary>
    ''' <param name="args">The arguments as the runtime split them.</param>
    ''' <param name="originalCommandLine">The whole command line, kept for the report.</param>
    Public Sub New(ByVal args() As String, ByVal originalCommandLine As String)
        Dim i As Integer
        Dim arg As String
        Dim upperArg As String

        m_OriginalCommandLine = originalCommandLine

        Do While i < args.Length
            arg = args(i)
            upperArg = arg.ToUpper(Globalization.CultureInfo.InvariantCulture)

            If upperArg = "/AF" OrElse upperArg = "/HR" Then
                ' The value is the next argument.
                If i + 1 >= args.Length Then
                    Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidCommandLineParam, New String() {arg})
                End If
                i += 1
                If upperArg = "/AF" Then
                    m_AssemblyToTest = args(i)
                Else
                    m_AlternateXSLT = args(i)
                End If
            ElseIf upperArg.StartsWith("/CL=") Then
                m_ClassToTest = arg.Substring(4)
            ElseIf upperArg.StartsWith("/TE=") Then
                m_SingleTest = arg.Substring(4)
            ElseIf upperArg.StartsWith("/ST=") Then
                m_TimeoutExec = ParseTimeout(arg)
            ElseIf upperArg.StartsWith("/TT=") Then
                m_TimeoutTest = ParseTimeout(arg)
            ElseIf upperArg.StartsWith("/AR=") Then
                Try
                    m_AllowAbort = Boolean.Parse(arg.Substring(4))
                Catch ex As FormatException
                    Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidCommandLineParam, New String() {arg})
                End Try
            ElseIf Text.RegularExpressions.Regex.IsMatch(arg, "^/[A-Za-z]+(=|$)") OrElse m_ScriptToTest IsNot Nothing Then
                ' An unknown switch (a path such as /home/x.vb is not one), or a second bare argument.
                Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidCommandLineParam, New String() {arg})
            Else
                m_ScriptToTest = arg
            End If
            i += 1
        Loop

        If m_AssemblyToTest Is Nothing OrElse m_AssemblyToTest = "" Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestAssembly)
        End If
        m_AssemblyToTest = IO.Path.GetFullPath(m_AssemblyToTest)
        If Not IO.File.Exists(m_AssemblyToTest) Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.MissingTestAssem, New String() {m_AssemblyToTest})
        End If

        ' Without a script the class template is used, which needs a class or method to call.
        If m_ScriptToTest Is Nothing Then
            If m_ClassToTest = "" Then
                Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestScript)
            End If
        ElseIf Not IO.File.Exists(m_ScriptToTest) Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoScriptFile, New String() {m_ScriptToTest})
        End If
    End Sub

    Private Function ParseTimeout(ByVal arg As String) As Integer
        Dim value As Integer
        Try
            value = Integer.Parse(arg.Substring(4), Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidTimeoutParameterValue, New String() {arg})
        End Try
        If value < 0 Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidTimeoutParameterValue, New String() {arg})
        End If
        Return value
    End Function

    ''' <summary>Full path of the assembly to test (/AF).</summary>
    Public ReadOnly Property AssemblyToTest() As String
        Get
            Return m_AssemblyToTest
        End Get
    End Property

    ''' <summary>The test script file, or Nothing when the class template is used.</summary>
    Public ReadOnly Property ScriptToTest() As String
        Get
            Return m_ScriptToTest
        End Get
    End Property

    ''' <summary>Namespace.Class or Namespace.Class.Method to call (/CL=), or Nothing.</summary>
    Public ReadOnly Property ClassToTest() As String
        Get
            Return m_ClassToTest
        End Get
    End Property

    ''' <summary>The one test to run (/TE=), or Nothing for all tests.</summary>
    Public ReadOnly Property SingleTest() As String
        Get
            Return m_SingleTest
        End Get
    End Property

    ''' <summary>Time allowed for each test in milliseconds (/TT=).</summary>
    Public ReadOnly Property TimeoutTest() As Integer
        Get
            Return m_TimeoutTest
        End Get
    End Property

    ''' <summary>Time allowed for the tested program to start in milliseconds (/ST=).</summary>
    Public ReadOnly Property TimeoutExec() As Integer
        Get
            Return m_TimeoutExec
        End Get
    End Property

    ''' <summary>Alternate report stylesheet (/HR), or an empty string.</summary>
    Public ReadOnly Property AlternateXSLT() As String
        Get
            Return m_AlternateXSLT
        End Get
    End Property

    ''' <summary>True when the abort form is to be shown (/AR=True).</summary>
    Public ReadOnly Property AllowAbort() As Boolean
        Get
            Return m_AllowAbort
        End Get
    End Property

    ''' <summary>The command line as the tester was started.</summary>
    Public ReadOnly Property OriginalCommandLine() As String
        Get
            Return m_OriginalCommandLine
        End Get
    End Property

End Class

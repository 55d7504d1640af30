' Compiles a VB or C# test script into a DLL in the temp folder and then inspects it by
' reflection. The constructor picks the code provider and reserves a numbered output file. It
' builds compiler options from comment lines at the head of the script and keeps the
' CompilerResults, which the reporting members expose. CreateTestScript or LoadTestScript then
' instantiate the script's TestScript class. Shared helpers read that object's DenyPermissions,
' ApplyPermissionSets and TestDescriptions fields and its Test method, and raise
' CasTesterException when these do not have the expected shapes.
Option Strict On
Option Explicit On 

Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Security
Imports System.Security.Permissions
Imports System.Resources
Imports System.Text.RegularExpressions

Friend Class TestScriptCompiler

#Region " Private vars and properties"

    ''' <summary>
    ''' Full path of the reserved output file, also handed to the compiler as OutputAssembly.
    ''' </summary>
    Private m_AssemblyPath As String
    ''' <summary>
    ''' Script source split on line feeds; CRLF source leaves a trailing carriage return on each
    ''' element, which GetSourceLine strips.
    ''' </summary>
    Private m_TestScriptCode() As String
    Private m_CompilerResults As CompilerResults

    ''' <summary>
    ''' Shared by all instances and created on the first GetTestDescription call that gets past the
    ''' script's own descriptions.
    ''' </summary>
    Private Shared m_ResourceManager As ResourceManager

#End Region

#Region " Constructor - obtain resources "

    Friend Sub New(ByVal Source As String, ByVal ScriptTech As TestScriptLanguage)

        Dim i As Integer
        Dim tmpFileStream As IO.FileStream
        Dim Codecompiler As ICodeCompiler
        Dim CodeProvider As CodeDomProvider

        Dim Parameters As CompilerParameters

        m_TestScriptCode = Source.Split(ControlChars.Lf)

        Try
            Select Case ScriptTech
                Case TestScriptLanguage.VB
                    CodeProvider = New VBCodeProvider
                Case TestScriptLanguage.CS
                    CodeProvider = New Microsoft.CSharp.CSharpCodeProvider
                Case Else
                    Exit Try
            End Select
            ' Any failure choosing the provider or creating its compiler is reported as
            ' NoCompiler, and the original exception is not kept.
            Codecompiler = CodeProvider.CreateCompiler

        Catch ex As Exception
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoCompiler)
        End Try

        ' Tries castst0.dll, castst1.dll and so on in the temp folder, moving to the next number
        ' after each failed File.Create. Once castst100.dll fails, i is 101 and the loop ends.
        Do
            m_AssemblyPath = IO.Path.GetTempPath() & "castst" & i.ToString & ".dll"
            Try
                tmpFileStream = IO.File.Create(m_AssemblyPath)
            Catch
                'Trouble finding a temp file
                i += 1
            End Try
        Loop While (tmpFileStream Is Nothing) And i <= 100

        If i > 100 Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTempFile)
        End If

        ' The empty file is closed at once so the compiler can write to the same path.
        tmpFileStream.Close()

        Try

            ' An exception thrown by the compiler itself becomes CompilerError. Ordinary source
            ' errors do not throw; they stay in m_CompilerResults for CompilerErrors to report.
            Parameters = New CompilerParameters
            Parameters.GenerateExecutable = False
            Parameters.OutputAssembly = m_AssemblyPath

            Parameters.CompilerOptions = BuildCompilerOptions(ScriptTech)
            m_CompilerResults = Codecompiler.CompileAssemblyFromSource(Parameters, Source)

        Catch ex As Exception
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.CompilerError, ex, Nothing)
        End Try
    End Sub

#End Region

#Region " Create assembly and parameters "

    ''' <summary>
    ''' The result always references this program's own assembly and System, System.Drawing and
    ''' System.Data, so a script can compile against the program's types. Header values follow that
    ''' list; for example, a header line // /r:Foo.dll puts Foo.dll right after System.Data.dll.
    ''' </summary>
    Friend Function BuildCompilerOptions(ByVal ScriptTech As TestScriptLanguage) As String

        Dim FoundCompilerOptions As Boolean
        Dim i As Integer

        Dim CSCCommandLine As String
        Dim CSCCompilerSpecs As String

        Dim m As Match

        ' Pass 1: search for command line for compiler starting in second line

        If Regex.IsMatch(m_TestScriptCode(0), "('|(//))\s*CommandLine") Then
            ' Header parsing runs only when the first line is a ' or // comment containing
            ' CommandLine. The lines after it are read until the first one that is not a comment
            ' marker followed by a slash.
            For i = 1 To m_TestScriptCode.Length
                FoundCompilerOptions = False
                ' A /r: or /reference: line, with the prefix matched case-insensitively, sets the
                ' reference text; a later such line replaces the earlier value rather than adding
                ' to it.
                m = Regex.Match(m_TestScriptCode(i), "('|(//))\s*/(?i:(r(eference)?:))(?<refline>.*)")

                If m.Success Then
                    CSCCommandLine = m.Groups("refline").Value
                    FoundCompilerOptions = True
                End If

                If Not FoundCompilerOptions Then
                    ' Any other slash line sets the remaining options to the text after the slash,
                    ' again keeping only the last such line.
                    m = Regex.Match(m_TestScriptCode(i), "('|(//))\s*/(?<refline>.*)")

                    If m.Success Then
                        CSCCompilerSpecs = m.Groups("refline").Value
                        FoundCompilerOptions = True
                    End If

                    If Not FoundCompilerOptions Then
                        Exit For
                    End If
                End If

            Next

        End If

        'By default, reference system, system.data, system.drawing

        Return "/debug /r:" & """" & Assembly.GetExecutingAssembly.Location & """,System.dll,System.Drawing.dll,System.Data.dll," & _
         CSCCommandLine & " " & CSCCompilerSpecs
    End Function

    ''' <summary>
    ''' This property and CompilerErrors read m_CompilerResults, so they hold values only once the
    ''' constructor has compiled.
    ''' </summary>
    Friend ReadOnly Property NativeReturnValue() As Integer
        Get
            Return m_CompilerResults.NativeCompilerReturnValue
        End Get
    End Property

    Friend ReadOnly Property CompilerErrors() As CompilerErrorCollection
        Get
            Return m_CompilerResults.Errors
        End Get
    End Property

    ''' <summary>
    ''' LineNum is one-based, matching compiler error line numbers. Trailing CR or LF characters are
    ''' removed. A line made only of such a character yields Nothing, and so does an out-of-range
    ''' number, because the exception is swallowed.
    ''' </summary>
    Friend Function GetSourceLine(ByVal LineNum As Integer) As String
        Try
            GetSourceLine = m_TestScriptCode(LineNum - 1)
            While GetSourceLine.EndsWith(ControlChars.Cr) OrElse GetSourceLine.EndsWith(ControlChars.Lf)
                If GetSourceLine.Length > 1 Then
                    GetSourceLine = GetSourceLine.Substring(0, GetSourceLine.Length - 1)
                Else
                    GetSourceLine = Nothing
                End If
            End While
        Catch
        End Try
    End Function

    Friend Function GetOutput() As System.Collections.Specialized.StringCollection

        'This returns information about warnings, informational errors and some error
        'conditions.

        Return m_CompilerResults.Output

    End Function

    Friend ReadOnly Property AssemblyPath() As String
        Get
            Return m_AssemblyPath
        End Get
    End Property

#End Region

#Region " Interacts with assembly "

    ''' <summary>
    ''' Creates the script's "TestScript" class and passes utility to its constructor. Any
    ''' failure is wrapped as NoTestScriptObject.
    ''' </summary>
    Friend Function CreateTestScript(ByVal utility As CasTestUtility) As Object

        ' Only a debug-build assertion; in every build the Try below still reports a failure as
        ' NoTestScriptObject.
        If Not (m_CompilerResults Is Nothing) Then
            If m_CompilerResults.CompiledAssembly Is Nothing Then
                Debug.Assert(False)
            End If
        End If

        'Make our temporary test object and give it the article to test.

        Try
            Dim scriptAssembly As Assembly = m_CompilerResults.CompiledAssembly
            ' The type is looked up by the name TestScript, ignoring case, and its constructor
            ' must take the utility as its only argument. If no such type exists, CreateInstance
            ' returns Nothing rather than throwing.
            Return scriptAssembly.CreateInstance("TestScript", _
                 True, BindingFlags.Default, Nothing, New Object() {utility}, Nothing, Nothing)

        Catch ex As Exception
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestScriptObject, ex, Nothing)

        End Try
    End Function


    ''' <summary>
    ''' Same as CreateTestScript, but for a test script DLL that is already built and is loaded
    ''' from scriptAssemblyPath.
    ''' </summary>
    Friend Shared Function LoadTestScript(ByVal scriptAssemblyPath As String, ByVal utility As CasTestUtility) As Object

        Dim scriptAssembly As Assembly

        'Make our temporary test object and give it the article to test.

        Try

            scriptAssembly = System.Reflection.Assembly.LoadFrom(scriptAssemblyPath)

            Return scriptAssembly.CreateInstance("TestScript", _
                     True, BindingFlags.Default, Nothing, New Object() {utility}, Nothing, Nothing)

        Catch ex As Exception
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoTestScriptObject, ex, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reads the script's public instance field DenyPermissions, matched case-insensitively, and
    ''' returns Nothing when the field is absent or holds Nothing. A value that is not a Hashtable
    ''' raises InvalidDenyPermissions. An entry whose value is neither a CodeAccessPermission nor a
    ''' PrincipalPermission raises InvalidDenyPermissionType. Keys are not checked.
    ''' </summary>
    Friend Shared Function GetDenyPermissions(ByVal tksTestScript As Object) As Collections.Hashtable

        Dim hshScriptDenyPermissions As Collections.Hashtable
        Dim PermRec As Collections.DictionaryEntry

        Try
            hshScriptDenyPermissions = CType(tksTestScript.GetType.InvokeMember _
                            ("DenyPermissions", BindingFlags.Public Or _
                            BindingFlags.Instance Or BindingFlags.IgnoreCase Or _
                            BindingFlags.GetField, Nothing, tksTestScript, Nothing), _
                                   System.Collections.Hashtable)
        Catch ex As System.MissingMemberException
            'Its okay -- doesn't have this function
            Return Nothing
        Catch ex As System.MissingFieldException
            Return Nothing
        Catch ex As System.InvalidCastException
            'It has the function, but the returned value is not a hashtable
            Throw CasTesterException.CreateException( _
              CasTesterException.CasTestExceptionTypes.InvalidDenyPermissions, ex, Nothing)
        End Try

        If hshScriptDenyPermissions Is Nothing Then Return Nothing

        For Each PermRec In hshScriptDenyPermissions
            If Not (TypeOf (PermRec.Value) Is CodeAccessPermission OrElse _
                    TypeOf (PermRec.Value) Is PrincipalPermission) Then

                Throw CasTesterException.CreateException( _
                  CasTesterException.CasTestExceptionTypes.InvalidDenyPermissionType)

            End If
        Next

        Return hshScriptDenyPermissions

    End Function

    ''' <summary>
    ''' Works like GetDenyPermissions but reads the ApplyPermissionSets field, and every value must
    ''' be a PermissionSet; it raises the same two exception types.
    ''' </summary>
    Friend Shared Function GetApplyPermissionSets(ByVal tksTestScript As Object) As Collections.Hashtable

        Dim hshScriptPermissionSets As Collections.Hashtable
        Dim PermRec As Collections.DictionaryEntry

        Try
            hshScriptPermissionSets = CType(tksTestScript.GetType.InvokeMember _
                            ("ApplyPermissionSets", BindingFlags.Public Or _
                            BindingFlags.Instance Or BindingFlags.IgnoreCase Or _
                            BindingFlags.GetField, Nothing, tksTestScript, Nothing), _
                                   System.Collections.Hashtable)
        Catch ex As System.MissingMemberException
            'Its okay -- doesn't have this function
            Return Nothing
        Catch ex As System.MissingFieldException
            Return Nothing
        Catch ex As System.InvalidCastException
            'It has the function, but the returned value is not a hashtable
            Throw CasTesterException.CreateException( _
              CasTesterException.CasTestExceptionTypes.InvalidDenyPermissions, ex, Nothing)
        End Try

        If hshScriptPermissionSets Is Nothing Then Return Nothing

        For Each PermRec In hshScriptPermissionSets
            If Not (TypeOf (PermRec.Value) Is PermissionSet) Then

                Throw CasTesterException.CreateException( _
                  CasTesterException.CasTestExceptionTypes.InvalidDenyPermissionType)

            End If
        Next

        Return hshScriptPermissionSets

    End Function

    ''' <summary>
    ''' Returns the public Test method, or Nothing when there is none or GetMethod throws, as it
    ''' does for an overloaded Test. A method that is found must take exactly an Assembly and an
    ''' ICASUtility, in that order, or InvalidTestScriptParameters is raised.
    ''' </summary>
    Friend Shared Function FindTestMethod(ByVal tksTestScript As Object, _
            ByRef blnDeferSecurity As Boolean) As MethodInfo


        Dim mtTestScriptMethod As MethodInfo
        Dim attr As Attribute
        Dim ObjectAttributes() As Object
        Dim ParamInfo() As ParameterInfo


        'Figure out if we need to defer security testing.

        Try
            mtTestScriptMethod = tksTestScript.GetType.GetMethod("Test")
        Catch ex As Exception
            Return Nothing
        End Try

        If mtTestScriptMethod Is Nothing Then
            Return Nothing
        End If

        ParamInfo = mtTestScriptMethod.GetParameters

        If ParamInfo.Length <> 2 Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidTestScriptParameters)
        End If

        If ParamInfo(0).ParameterType IsNot GetType(System.Reflection.Assembly) OrElse ParamInfo(1).ParameterType IsNot GetType(ICASUtility) Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidTestScriptParameters)
        End If

        ObjectAttributes = mtTestScriptMethod.GetCustomAttributes(False)

        ' The attribute is matched by simple class name, so a DeferSecurityAttribute declared
        ' inside the script is recognised. blnDeferSecurity is only ever set to True, so callers
        ' must start it at False.
        For Each attr In ObjectAttributes
            'DeferSecurityAttribute class defined in test script
            If attr.GetType.Name = "DeferSecurityAttribute" Then
                blnDeferSecurity = True
            End If
        Next

        Return mtTestScriptMethod

    End Function

    ''' <summary>
    ''' Raises the first problem found, in this order: an invalid permission field, then a
    ''' TestDescriptions value that is not a Hashtable, then NoCASSettings, then a Test method with
    ''' the wrong parameters. A script with no Test method passes, because FindTestMethod then
    ''' returns Nothing.
    ''' </summary>
    Friend Shared Sub ValidateSettings(ByVal tksTestScript As Object)


        Dim htDenyPermissions As Collections.Hashtable
        Dim htApplyPermissionSets As Collections.Hashtable

        Dim TestCount As Integer

        htDenyPermissions = GetDenyPermissions(tksTestScript)

        If Not htDenyPermissions Is Nothing Then
            TestCount = htDenyPermissions.Count
        End If

        htApplyPermissionSets = GetApplyPermissionSets(tksTestScript)

        If Not htApplyPermissionSets Is Nothing Then
            TestCount += htApplyPermissionSets.Count
        End If

        Dim htTestDescriptions As Collections.Hashtable

        Try
            htTestDescriptions = CType(tksTestScript.GetType.InvokeMember("TestDescriptions", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.GetField, Nothing, tksTestScript, Nothing), Collections.Hashtable)
        Catch ex As InvalidCastException
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.InvalidTestDescriptions, ex, Nothing)
        Catch ex As Exception
            ' Treat missing TestDescriptions as non-Fatal
        End Try

        ' The count is the entries of both tables combined; for example, two deny entries and no
        ' permission sets give 2, which passes.
        If TestCount = 0 Then
            Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.NoCASSettings)
        End If

        Dim blnDeferSecurity As Boolean
        'This method throws all necessary exceptions when needed, we don't need to check them.  Also, the return value
        'is unneeded in this case.
        FindTestMethod(tksTestScript, blnDeferSecurity)

    End Sub


    ''' <summary>
    ''' Lookup order: the script's TestDescriptions entry for testKey, then the embedded
    ''' ClassTemplateDescription resource keyed by testKey.ToString, then a named permission
    ''' set's "Name:Description", and finally testKey.ToString itself.
    ''' </summary>
    Friend Shared Function GetTestDescription(ByVal tksTestScript As Object, ByVal testKey As Object) As String

        Dim htTestDescriptions As Collections.Hashtable

        Dim ResourceFileName As String

        Try
            htTestDescriptions = CType(tksTestScript.GetType.InvokeMember("TestDescriptions", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.GetField, Nothing, tksTestScript, Nothing), Collections.Hashtable)
        Catch
            'None.. ignore this object.  It may not be implemented.
        End Try

        If Not htTestDescriptions Is Nothing Then
            If htTestDescriptions.ContainsKey(testKey) Then
                GetTestDescription = htTestDescriptions.Item(testKey).ToString
                Exit Function
            End If
        End If

        'If the description is a constant defined in the framework, find it in the resource manager
        If m_ResourceManager Is Nothing Then
            ResourceFileName = GetType(CasTesterException).Namespace & ".ClassTemplateDescription"
            m_ResourceManager = New ResourceManager(ResourceFileName, GetType(TestScriptCompiler).Assembly)
        End If

        ' GetString uses the current UI culture and a string key, so a non-string testKey is
        ' matched by its ToString form.
        GetTestDescription = m_ResourceManager.GetString(testKey.ToString)

        If (GetTestDescription Is Nothing) Then
            'Get the permission description.

            htTestDescriptions = If(GetApplyPermissionSets(tksTestScript), New Collections.Hashtable)

            ' A key with no entry gives Nothing, which is not a NamedPermissionSet, so the code
            ' falls through to testKey.ToString.
            Dim psPset As PermissionSet = CType(htTestDescriptions.Item(testKey), PermissionSet)
            Dim npsPermissionSet As NamedPermissionSet
            If TypeOf psPset Is NamedPermissionSet Then
                npsPermissionSet = CType(psPset, NamedPermissionSet)

                GetTestDescription = npsPermissionSet.Description
                ' A description and a non-blank name are both required. A set named Everything
                ' with the description Full access yields "Everything:Full access". If the name is
                ' blank, testKey.ToString is returned, not the description alone.
                If GetTestDescription IsNot Nothing AndAlso Trim(npsPermissionSet.Name) <> "" Then
                    'Return the name of the permission set (Everything, Nothing) as the description
                    Return npsPermissionSet.Name & ":" & GetTestDescription
                End If
            End If

            Return testKey.ToString

        End If

    End Function

#End Region

End Class

Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Security
Imports System.Security.Permissions

''' <summary>
'''A class that exposes methods through which 
'''you can easily create entries in the CAS test report
''' </summary>
Friend Class CasReportWriter
    Implements IDisposable

    Private ReportFile As String '< The full name of the report file
    Private ReportStream As IO.Stream '< The report file object
    Private ReportDocument As XmlDocument  '< the main document object
    Private CurrentTestNode As XmlNode  '< node of string description

    Private AlternateXslt As String


    Private Const PermissionNodeName As String = "Permission"
    Private Const TypeAttributename As String = "Type"
    Private Const AttributeNodeName As String = "PermissionAttribute"
    Private Const NameAttributeName As String = "Name"
    Friend _scriptAssemblyPath As String

    ''' <summary>
    ''' Gets the filename in use as a report file
    ''' </summary>
    ''' <value>path</value>
    Public ReadOnly Property ReportPath() As String
        Get
            Return ReportFile
        End Get
    End Property

    Public Sub New(ByVal commandline As CommandLineInfo)
        'Get a file name for the report, make a new report file
        Dim ReportDirectory As String = IO.Path.GetDirectoryName(commandline.AssemblyToTest)
        Dim ReportFilename As String = ""
        Dim FileIndex As Integer = 1
        Dim fileinfo As IO.FileInfo
        Dim DemoXslt As String

        If SpareFlag Then
            DemoXslt = "Ralnorix.CASTester.CasReportDemo.xslt"
        Else
            DemoXslt = "Ralnorix.CASTester.CasReport.xslt"
        End If

        Do 'Find an unused filename
            ' Tries CasReport001.xml, CasReport002.xml and so on beside the tested assembly,
            ' and takes the first name that does not exist.
            ReportFilename = ReportDirectory & String.Format("\CasReport{0:000}.xml", FileIndex)

            fileinfo = New IO.FileInfo(ReportFilename)
            FileIndex = FileIndex + 1
        Loop Until fileinfo.Exists = False

        ReportStream = fileinfo.Create
        ReportFile = ReportFilename  ' Note fullpath already known

        ReportDocument = New XmlDocument
        MakeMainNodes(commandline)

        Dim stylesheet As String
        Dim stylestream As IO.Stream
        Dim xsltreader As IO.StreamReader

        ' An alternate stylesheet from the command line must be readable, or construction
        ' fails. Demo mode ignores it.
        If commandline.AlternateXSLT <> "" AndAlso SpareFlag = False Then
            Try
                xsltreader = New IO.StreamReader(commandline.AlternateXSLT)
                stylesheet = xsltreader.ReadToEnd
                xsltreader.Close()
            Catch ex As Exception
                Throw CasTesterException.CreateException(CasTesterException.CasTestExceptionTypes.AltXSLMissing2, _
                    New String() {commandline.AlternateXSLT, ex.Message})
            End Try

        Else
            stylesheet = Nothing

            ' Otherwise an optional stylesheet named by a localized string is tried. If it
            ' cannot be read, only a trace line is written and the embedded resource is used.
            AlternateXslt = CasTesterException.GetLocalizedString("AltXSLName")
            ' Use the document name here - the message is the name.
            If AlternateXslt <> "" Then
                Try
                    xsltreader = New IO.StreamReader(AlternateXslt)
                    stylesheet = xsltreader.ReadToEnd
                    xsltreader.Close()
                Catch ex As Exception
                    Trace.WriteLine(String.Format(CasTesterException.GetLocalizedString("AltXSLMissing"), AlternateXslt) & ex.Message)
                End Try
            End If
        End If
        If stylesheet Is Nothing Then
            Try
                stylestream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(DemoXslt)
                xsltreader = New IO.StreamReader(stylestream)
                stylesheet = xsltreader.ReadToEnd
            Catch
                'This would be a beta buildthat someone forgot to update... 
                Throw New System.Exception("Internal error - missing CasReport resource")
            End Try
        End If

        'Otherwise stick it in TestAssembly path
        If commandline.AlternateXSLT <> "" Then
            AlternateXslt = ReportDirectory _
                & "\" & IO.Path.GetFileName(commandline.AlternateXSLT)
        Else
            AlternateXslt = ReportDirectory _
                & "\casreport.xslt"
        End If

        fileinfo = New IO.FileInfo(AlternateXslt)
        Dim xsltfilestream As IO.FileStream = fileinfo.Create()

        Dim xsltfilewriter As New IO.StreamWriter(xsltfilestream)
        xsltfilewriter.WriteLine(stylesheet)
        xsltfilewriter.Close()

    End Sub

    ''' <summary>
    ''' Memory mode: ReportFile stays Nothing, so LastTestNode returns the XML root and results
    ''' land directly under it, ready for SaveToAppDomain.
    ''' </summary>
    Public Sub New(ByVal memory As IO.MemoryStream)
        ReportStream = memory
        ReportDocument = New XmlDocument
        ReportDocument.AppendChild(ReportDocument.CreateElement("XML"))
    End Sub


    Private Sub MakeMainNodes(ByVal commandline As CommandLineInfo)
        ' The declaration must come first and the stylesheet instruction must come before the
        ' root element.
        ReportDocument.AppendChild(ReportDocument.CreateXmlDeclaration("1.0", Nothing, Nothing))

        Dim XsltReference As String, XmlTestNode As XmlElement
        Dim TestsNode As XmlNode

        ' Insert a stylesheet element

        If commandline.AlternateXSLT <> "" Then
            XsltReference = IO.Path.GetFileName(commandline.AlternateXSLT)
        Else
            XsltReference = "casreport.xslt"
        End If
        ReportDocument.AppendChild( _
            ReportDocument.CreateProcessingInstruction( _
            "xml-stylesheet", "type='text/xsl' href='" & XsltReference & "'"))

        ' Root element
        TestsNode = ReportDocument.AppendChild(ReportDocument.CreateElement("Tests"))
        Dim TestAttribute As XmlAttribute

        ' Test date element
        TestAttribute = ReportDocument.CreateAttribute("TestDate")
        TestAttribute.Value = Now.ToString
        TestsNode.Attributes.Append(TestAttribute)


        ' Test Assembly element
        XmlTestNode = ReportDocument.CreateElement("TestAssembly")
        XmlTestNode.AppendChild(ReportDocument.CreateTextNode( _
            IO.Path.GetFullPath(commandline.AssemblyToTest)))
        TestsNode.AppendChild(XmlTestNode)

        ' Short test assembly name element
        XmlTestNode = ReportDocument.CreateElement("TestAssemblyShort")
        XmlTestNode.AppendChild(ReportDocument.CreateTextNode( _
            IO.Path.GetFileName(commandline.AssemblyToTest)))
        TestsNode.AppendChild(XmlTestNode)

        ' Command line (without the path of the executable)
        XmlTestNode = ReportDocument.CreateElement("CommandLine")
        ' Drops everything before the last occurrence of the executable name, along with a
        ' quote right after it. For example, "C:\Tools\Ralnorix.CASTester.exe" /x becomes
        ' Ralnorix.CASTester.exe /x.
        Dim shownCommandLine As String = System.Text.RegularExpressions.Regex.Replace(commandline.OriginalCommandLine, "(.*)((?i:ralnorix.castester11.exe))(""?)", "$2")
        XmlTestNode.AppendChild(ReportDocument.CreateTextNode( _
            shownCommandLine))
        TestsNode.AppendChild(XmlTestNode)

        If SpareFlag Then
            ' Remaining count
            XmlTestNode = ReportDocument.CreateElement("DemoRemaining")
            XmlTestNode.AppendChild(ReportDocument.CreateTextNode( _
                SpareIndex.ToString))
            TestsNode.AppendChild(XmlTestNode)
        End If

    End Sub


    '''<summary>
    '''Add a test line
    '''</summary>
    '''<param name="testname">The test.</param>
    Public Sub AddTest(ByVal testname As String)

        ' New node to represent the new test
        CurrentTestNode = ReportDocument.CreateElement("Test")
        ' AddTestSummary reads this Description attribute from every Test.
        CurrentTestNode.Attributes.Append( _
            CreateAttribute("Description", testname))


        ' Add it as a child of the Tests node.
        Dim TestsNode As XmlNode = ReportDocument.GetElementsByTagName("Tests").Item(0)
        TestsNode.AppendChild(CurrentTestNode)
    End Sub

    '''<summary>
    '''Record an exception.
    '''</summary>
    '''<param name="testname">The name of the test where the exception was detected.</param>
    '''<param name="ex">The exception settings.</param>
    '''<param name="comment">Information to record with the error</param>
    Public Sub AddTestException(ByVal testname As String, ByVal ex As Exception, ByVal comment As String)

        ' Deal with an rare occurrence.
        While Not ex.InnerException Is Nothing AndAlso TypeOf (ex) Is System.Reflection.TargetInvocationException
            ex = ex.InnerException
        End While

        AddTestResult(testname, ex, comment)

    End Sub

    '''<summary>
    '''Add a TestResult node to the current testcase record.
    '''</summary>
    '''<param name="testname">The name of the test</param>
    '''<param name="ex">The exception object</param>
    '''<param name="comment">The note.</param>
    Public Sub AddTestResult(ByVal testname As String, ByVal ex As Exception, ByVal comment As String)

        Dim TestResultNode As XmlNode
        ' Children of the node are a Comment tag and Exception tags
        SyncLock ReportDocument
            TestResultNode = LastTestNode()
            TestResultNode.AppendChild(BuildTestResultNode(testname, ex, comment))

        End SyncLock

    End Sub

    '''<summary>
    '''Add a progress note to the current testcase record.
    '''</summary>
    Public Sub AddProgressNote(ByVal Message As String)


        'This can be called from any thread.
        Dim TestResultNode As XmlNode
        Dim localizedstring As String

        SyncLock ReportDocument
            TestResultNode = LastTestNode()
            localizedstring = CasTesterException.GetLocalizedString(Message)
            TestResultNode.AppendChild(CreateTextElement("ProgressNote", localizedstring))
        End SyncLock

    End Sub

    Private Function LastTestNode() As XmlNode
        'Get last test node in the document

        If ReportFile Is Nothing Then
            ' In memory mode every result goes under the single root element.
            Return ReportDocument.FirstChild
        End If

        Dim XTestlist As XmlNodeList
        XTestlist = ReportDocument.GetElementsByTagName("Test")
        ' In file mode AddTest must run first. With no Test element, Item(-1) yields Nothing
        ' and the append fails.
        Return XTestlist.Item(XTestlist.Count - 1)
    End Function


    Private Function BuildTestResultNode(ByVal testname As String, ByVal ex As Exception, ByVal comment As String) As XmlNode
        'This can be called from any thread.

        'Some dueling is necessary as the testname and the exception might contain strings to localize.
        Dim descriptiontext As String                   ' Description of what was being tested
        Dim resultNode As XmlNode

        descriptiontext = CasTesterException.GetLocalizedString(testname)
        resultNode = ReportDocument.CreateElement("TestResult")
        resultNode.Attributes.Append(CreateAttribute("TestDescription", descriptiontext))

        ' A Nothing comment adds no Comment element.
        If Not comment Is Nothing Then
            'Record the exceptions generated
            resultNode.AppendChild(CreateTextElement("Comment", CasTesterException.GetLocalizedString(comment)))
        End If

        Dim ProcessedEx As Exception = ex

        ' Each exception in the inner chain becomes a sibling Exception element, outermost
        ' first.
        While Not ProcessedEx Is Nothing
            resultNode.AppendChild(BuildExceptionNode(ProcessedEx))
            ProcessedEx = ProcessedEx.InnerException()
        End While
        Return resultNode
    End Function

    ''' <summary>
    ''' Add a summary line with the result of each test to the report.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddTestSummary()

        Dim XTestlist As XmlNodeList
        Dim XTest As XmlNode
        Dim XSummaryLine As XmlNode
        Dim XResult As XmlNode
        Dim XSummary As XmlNode

        XTestlist = ReportDocument.GetElementsByTagName("Test")
        If XTestlist.Count = 0 Then
            Return
        End If

        XSummary = ReportDocument.CreateElement("TestSummary")

        ' The node list is live, but only TestSummary elements are added, so the set of Test
        ' elements does not change while iterating.
        For Each XTest In XTestlist
            XSummaryLine = ReportDocument.CreateElement("TestSummaryLine")
            XSummaryLine.AppendChild(CreateTextElement("Description", XTest.Attributes("Description").Value))
            ' A test passes only when it has no direct TestResult child. Progress notes and
            ' security settings do not affect the result.
            XResult = XTest("TestResult")
            If XResult Is Nothing Then
                XSummaryLine.AppendChild(CreateTextElement("Result", "Passed"))
            Else
                XSummaryLine.AppendChild(CreateTextElement("Result", "Exceptions Occurred"))
            End If
            XSummary.AppendChild(XSummaryLine)
        Next

        ' The summary goes before the first Test. Each call inserts another summary.
        ReportDocument.GetElementsByTagName("Tests").Item(0).InsertBefore(XSummary, XTestlist(0))

    End Sub

    ''' <summary>
    ''' Convert an exception into an XML tree
    ''' </summary>
    ''' <param name="ExToProcess">Exception object</param>
    ''' <returns>An XML with the exception structure. This is inserted into a node
    ''' by the caller.</returns>
    Public Function BuildExceptionNode(ByVal ExToProcess As Exception) As XmlNode

        Dim exceptionNode As XmlNode
        Dim stackTraceNode As XmlNode

        exceptionNode = ReportDocument.CreateElement("Exception")
        exceptionNode.AppendChild(CreateTextElement("Type", ExToProcess.GetType().Name))
        exceptionNode.AppendChild(CreateTextElement("Message", ExToProcess.Message))

        stackTraceNode = BuildStackTraceNode(ExToProcess)
        If Not stackTraceNode Is Nothing Then
            exceptionNode.AppendChild(stackTraceNode)
        End If

        Return exceptionNode

    End Function

    Public Function BuildStackTraceNode(ByVal ex As Exception) As XmlNode
        Dim appendNode As Boolean
        Dim regmatch As Match

        Dim StackTraceLines() As String
        Dim NamespaceName As String
        Dim Stacknode As XmlNode = ReportDocument.CreateElement("StackTrace")
        ' Anchored at the line start, unlike HasUserStackFrame.
        Dim scrapedtokens As New Regex("^at\s+(?<Namespace>(System\.)|(Microsoft\.)|(Ralnorix\.CASTester\.))?.*")

        ' if no stack trace, forget it..
        If ex.StackTrace Is Nothing Then
            Return Nothing
        End If

        Dim trimmed As String
        Dim line As String

        ' entries are seperated with ("/n")
        StackTraceLines = ex.StackTrace.Split(New Char() {ControlChars.Lf})
        For Each line In StackTraceLines
            'clean up trailing vbcr 
            If line.EndsWith(vbCr) Then
                line = line.Substring(0, line.Length - 1)
            End If
            trimmed = Trim(line)
            NamespaceName = ""

            regmatch = scrapedtokens.Match(trimmed)
            If Not (regmatch Is Nothing) AndAlso regmatch.Success Then
                NamespaceName = regmatch.Groups("Namespace").Value
                If NamespaceName = "" Then
                    ' appendNode never resets. Framework and tester frames before the first
                    ' user frame are dropped, and every line after it is kept, including
                    ' framework frames and lines that do not start with "at".
                    appendNode = True
                    ' Only user frame lines have their paths shortened.
                    line = FixStackTraceLine(line)
                End If
            End If

            If appendNode Then
                ' Format the node nicely
                Stacknode.AppendChild(CreateTextElement("StackTraceLine", line))
            End If
        Next

        If appendNode Then
            Return Stacknode
        End If

        ' Nothing means no user frame was found, so the exception gets no StackTrace element.
        Return Nothing

    End Function

    Private Function FixStackTraceLine(ByVal line As String) As String

        Dim escapedpath As String
        Dim assemblyregex As Regex

        ' _scriptAssemblyPath must be set before any stack trace is processed. The path is
        ' escaped because backslashes and dots are regex metacharacters.
        escapedpath = IO.Path.GetDirectoryName(_scriptAssemblyPath)
        escapedpath = Regex.Escape(escapedpath)

        assemblyregex = New Regex("(in\s+)(" & escapedpath & "[^:\s]+)")
        If assemblyregex.IsMatch(line) Then
            line = assemblyregex.Replace(line, "in " & IO.Path.GetFileName(m_CommandLineInfo.ScriptToTest))
        End If

        Return line

    End Function

    Public Sub AddSecuritySetting(ByVal permissionset As PermissionSet, ByVal configuration As String)
        ' Add the additional permissions

        Dim XNewPermission As XmlNode
        Dim CurrentPermission As IPermission
        Dim TestNode As XmlNode
        Dim SecuritySettingNode As XmlNode

        TestNode = LastTestNode()

        ' Describe which security settings we are running in
        SecuritySettingNode = ReportDocument.CreateElement("SecuritySetting")
        TestNode.AppendChild(SecuritySettingNode)
        ' Only named sets get a PermissionSet attribute.
        If TypeOf (permissionset) Is NamedPermissionSet Then
            Dim Namedset As NamedPermissionSet = CType(permissionset, NamedPermissionSet)
            SecuritySettingNode.Attributes.Append( _
                CreateAttribute("PermissionSet", Namedset.Name))
        End If

        SecuritySettingNode.AppendChild(ReportDocument.CreateElement("AssertType"))
        SecuritySettingNode.LastChild.Attributes.Append(CreateAttribute("Type", configuration))


        Dim tp As System.Collections.IEnumerator = permissionset.GetEnumerator

        While tp.MoveNext
            CurrentPermission = CType(tp.Current, IPermission)

            ' toxml on IPermission is buggy in some configrations, so cast it first.
            If TypeOf (CurrentPermission) Is CodeAccessPermission Then
                XNewPermission = BuildPermissionNode(CType(CurrentPermission, CodeAccessPermission).ToXml, CurrentPermission)
                SecuritySettingNode.AppendChild(XNewPermission)
            ElseIf TypeOf (CurrentPermission) Is PrincipalPermission Then
                XNewPermission = BuildPermissionNode(CType(CurrentPermission, PrincipalPermission).ToXml, CurrentPermission)
                SecuritySettingNode.AppendChild(XNewPermission)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Add xml permissions to current permission
    ''' </summary>
    ''' <param name="elem"></param>
    ''' <param name="current"></param>
    ''' <returns></returns>
    ''' <remarks>Errors are shown in a message box.</remarks>
    Private Function BuildPermissionNode(ByVal elem As SecurityElement, ByVal current As Object) As XmlNode
        Dim XNewPermission As XmlNode = Nothing

        Dim xattr As Collections.IDictionaryEnumerator
        Dim hash As Hashtable

        Try
            XNewPermission = ReportDocument.CreateElement(PermissionNodeName)
            Dim XAttrib As XmlAttribute = CreateAttribute(TypeAttributename, current.GetType().Name)
            XNewPermission.Attributes.SetNamedItem(XAttrib)

            ' The next section figures out which permission this is
            ' and matches it to a specific permission list
            hash = elem.Attributes
            xattr = hash.GetEnumerator()


            While xattr.MoveNext()
                Dim XNewPermAttrib As XmlNode = ReportDocument.CreateElement(AttributeNodeName)
                XAttrib = CreateAttribute(NameAttributeName, xattr.Key.ToString)
                ' Add the attribute to the node 
                Dim XAttribValue As XmlText = ReportDocument.CreateTextNode(xattr.Value.ToString)
                XNewPermAttrib.Attributes.SetNamedItem(XAttrib)
                XNewPermission.AppendChild(XNewPermAttrib)
                XNewPermission.LastChild.AppendChild(XAttribValue)
            End While
        Catch ex As Exception
            MsgBox(ex.Message, , "Error retrieving permissions description")
        End Try

        BuildPermissionNode = XNewPermission
    End Function

    Private Function CreateTextElement(ByVal NodeName As String, ByVal NodeValue As String) As XmlNode


        Dim NewlyNamedNode As XmlNode = ReportDocument.CreateElement(NodeName)
        NewlyNamedNode.AppendChild(ReportDocument.CreateTextNode(NodeValue))
        CreateTextElement = NewlyNamedNode

    End Function

    Private Function CreateAttribute(ByVal attributename As String, ByVal Value As String) As XmlAttribute
        Dim XmlAttrib As XmlAttribute

        XmlAttrib = ReportDocument.CreateAttribute(attributename)
        XmlAttrib.Value = Value
        CreateAttribute = XmlAttrib
    End Function

    Public Sub AddSetupError(ByVal ex As Exception)
        Dim TestsNode As XmlNode
        Dim SetupErrorNode As XmlNode

        TestsNode = ReportDocument.GetElementsByTagName("Tests").Item(0)

        SetupErrorNode = ReportDocument.CreateElement("SetupError")
        While Not ex Is Nothing
            ' One line per exception in the chain. Reflection wrappers are shown as a
            ' localized script runtime error instead of their own message.
            If Not TypeOf (ex) Is System.Reflection.TargetInvocationException Then
                SetupErrorNode.AppendChild(CreateTextElement("SetupErrorLine", ex.Message))
            Else
                SetupErrorNode.AppendChild(CreateTextElement("SetupErrorLine", CasTesterException.GetLocalizedString("RuntimeErrorInScript")))
            End If
            ex = ex.InnerException
        End While

        TestsNode.AppendChild(SetupErrorNode)

    End Sub

    ''' <summary>
    ''' Only valid for a writer built on a MemoryStream, because the cast fails otherwise.
    ''' Afterwards the stream is Nothing, so this writer cannot save again and Dispose does
    ''' nothing.
    ''' </summary>
    Public Sub SaveToAppDomain(ByVal datakey As String)
        'Save to memory stream if from a proxy.

        SyncLock ReportDocument
            ReportDocument.Save(ReportStream)
            ReportStream.Flush()
            ReportStream.Seek(0, IO.SeekOrigin.Begin)
            Dim ms As IO.MemoryStream = CType(ReportStream, IO.MemoryStream)
            System.AppDomain.CurrentDomain.SetData(datakey, ms.ToArray)
            ReportStream.Close()
            ReportStream = Nothing
        End SyncLock

    End Sub

    Public Sub LoadFromAppDomain(ByVal datakey As String, ByVal AppDomain As AppDomain)
        ' Merge a simple like-minded document into this document.

        SyncLock ReportDocument
            Dim buffer() As Byte = CType(AppDomain.GetData(datakey), Byte())
            ' Missing or empty data merges nothing.
            If buffer Is Nothing OrElse buffer.Length = 0 Then
                Return
            End If

            Dim bufferStream As New IO.MemoryStream(buffer)
            Dim appDomainReport As New XmlDocument
            ' No external resources are resolved while loading the passed-in document.
            appDomainReport.XmlResolver = Nothing


            appDomainReport.Load(bufferStream)
            bufferStream.Close()

            ' The Odd looking firstchild is because the document has an invisible root
            '  
            Dim OriginalNode, NewNode As XmlNode

            For Each OriginalNode In appDomainReport.FirstChild
                ' Nodes from another document must be imported before they can be appended.
                ' CurrentTestNode must already be set by AddTest.
                NewNode = ReportDocument.ImportNode(OriginalNode, True)
                CurrentTestNode.AppendChild(NewNode)
            Next
        End SyncLock

    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose

        If ReportStream Is Nothing OrElse ReportDocument Is Nothing Then
            Return
        End If
        ' The file must be saved and closed before the transform, because Transform reads the
        ' report back from disk.
        ReportDocument.Save(ReportStream)
        ReportStream.Close()
        ReportStream = Nothing

        Try
            ' Transform the report into html.
            Dim XsltProc As New System.Xml.Xsl.XslTransform

            XsltProc.Load(AlternateXslt)

            'The output file has a htm extension in the same path as the xml.
            Dim HtmResultsFileName As String = IO.Path.ChangeExtension(ReportFile, ".htm")
            XsltProc.Transform(ReportFile, HtmResultsFileName)

        Catch ex As Exception
            ' A failed transform is only traced. The XML report is already saved.
            Trace.WriteLine(CasTesterException.GetLocalizedString("XSLTranformError") & ex.Message)
        Finally
            ' Clearing the document makes a second Dispose return early.
            ReportDocument = Nothing
        End Try

    End Sub

#End Region
End Class

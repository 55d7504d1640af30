' Holds the launcher's settings in memory: three growable lists of recently used names (files,
' test scripts and XSLT files), plus the test method, the run type, boolean options, two timeout
' numbers and a command line. Each list is a fixed-capacity array with a separate count, and one
' shared set of private helpers does the append, insert, remove, find and index work on whichever
' count, capacity and array a public wrapper passes in. Output writes the whole state into a new
' XmlDocument under a RalnorixCASTester root. The shared MyXMLTextSearch walks an XmlTextReader
' down a path of element names and then checks that element's attributes.
Option Strict On
Public Class CASTestSettings
    ''' <summary>
    ''' Element and attribute names used by Output. Changing one changes the layout of every
    ''' document written afterwards.
    ''' </summary>
    Private Const MYXMLROOT As String = "RalnorixCASTester"
    Private Const MYXMLTEST As String = "RecentTests"
    Private Const MYXMLFILENAME As String = "FileNames"
    Private Const MYXMLTSCRIPTNAME As String = "TestScriptNames"
    Private Const MYXMLOPTIONS As String = "Options"
    Private Const MYXMLMETHOD As String = "TestMethod"
    Private Const MYXMLCLASS As String = "Class"
    Private Const MYXMLSCRIPT As String = "Script"
    Private Const MYXMLRUNTYPE As String = "Run"
    Private Const MYXMLALLTEST As String = "AllTest"
    Private Const MYXMLSINGLETEST As String = "SingleTest"
    Private Const MYXMLABORT As String = "AllowAbort"
    Private Const MYXMLNEWWINDOW As String = "ReportInNewWindow"
    Private Const MYXMLXSLT As String = "XSLT"
    Private Const MYXMLALTERNATE As String = "UseAlternateFile"
    Private Const MYXMLXSLTRECENT As String = "XSLTRecentFiles"
    Private Const MYXMLTIMEOUT As String = "TimeOut"
    Private Const MYXMLDELAY As String = "DelayStart"
    Private Const MYXMLCOMPLETION As String = "Completion"
    Private Const MYXMLCMDLINE As String = "CommandLine"
    ''' <summary>
    ''' Written as the text of the boolean option elements, so each flag is stored as the word True
    ''' or False.
    ''' </summary>
    Private Const XMLTRUE As String = "True"
    Private Const XMLFALSE As String = "False"

    'Note to keep in synch with Addin\castesterlauncher.xml file created by CAS/Tester installer
    Friend Const DefaultConfigFileName As String = "castesterlauncher11.xml"


    ''' <summary>
    ''' Messages carried by the plain Exception thrown from GetFileName, InsertFile and RemoveFile.
    ''' </summary>
    Private Const INVALIDINDEXTYPE As String = "Invalid file name type index"
    Private Const INVALIDINDEX As String = "Invalid array index specified"
    Private mxmlfilename As String
    ''' <summary>
    ''' Only slots 0 to count-1 of each list hold live names. Slots past the count may hold Nothing
    ''' or stale copies left behind by RemoveFile.
    ''' </summary>
    Private mfilenames() As String              'file names recently edited
    Private mtestscriptnames() As String        'file names with test scripts recently edited
    Private mfncount As Integer                 'number of file names
    Private mtsncount As Integer                'number of test script names
    ''' <summary>
    ''' Capacity, not array length: ReDim names(max) allocates max+1 slots, so each array always has
    ''' one spare slot beyond its capacity.
    ''' </summary>
    Private mfnmaxsize As Integer              'number of elements available in array
    Private mtsnmaxsize As Integer              'number of elements available in array
    ''' <summary>
    ''' Both the starting capacity and the growth step. Example: appending an 11th name when
    ''' count=10 and capacity=10 raises capacity to 20, and the array now has 21 slots.
    ''' </summary>
    Private Const ARRAYGROWSIZE As Integer = 10
    ''' <summary>
    ''' Selects which list GetFileName reads. Only the three property getters use it, each with a
    ''' fixed member.
    ''' </summary>
    Private Enum FileNameTypeEnum                'File Name array indices
        fnFileNames
        fnTestScriptName
        fnUserDefinedXSLTFileName
    End Enum
    Public Enum TestMethodEnum
        TESTCLASS
        TESTSCRIPT
    End Enum
    Public Enum RunTypeEnum
        RUNALLTEST
        RUNSINGLETEST
    End Enum
    Private mtestmethod As TestMethodEnum
    Private mruntype As RunTypeEnum
    Private mbAllowAbort As Boolean
    Private mbOutputInNewWindow As Boolean
    Private mbAlternateXSLT As Boolean
    Private mxsltcount As Integer
    Private mxsltmaxsize As Integer
    Private mxsltfilenames() As String
    Private mstcommandline As String
    ''' <summary>
    ''' Defaults restored by Init. Output writes the current values as the DelayStart and Completion
    ''' attributes of TimeOut.
    ''' </summary>
    Private Const DEFDELAYSTART As Integer = 1000
    Private Const DEFCOMPLETION As Integer = 5000
    Private mdelaystart As Integer
    Private mcompletion As Integer
    Private mstreportfile As String
    ''' <summary>
    ''' Puts every field back to its default: empty lists at capacity 10, TESTCLASS, RUNALLTEST,
    ''' abort allowed, report in a new window, no alternate XSLT, and an empty command line and
    ''' report file.
    ''' </summary>
    Private Sub Init()
        mxmlfilename = ""
        mfncount = 0
        mtsncount = 0
        mxsltcount = 0

        mfnmaxsize = ARRAYGROWSIZE
        mtsnmaxsize = ARRAYGROWSIZE
        mxsltmaxsize = ARRAYGROWSIZE
        ReDim mfilenames(mfnmaxsize)
        ReDim mtestscriptnames(mtsnmaxsize)
        ReDim mxsltfilenames(mxsltmaxsize)

        mtestmethod = TestMethodEnum.TESTCLASS
        mruntype = RunTypeEnum.RUNALLTEST
        mstcommandline = ""
        mbAllowAbort = True
        mbOutputInNewWindow = True
        mbAlternateXSLT = False
        mdelaystart = DEFDELAYSTART
        mcompletion = DEFCOMPLETION
        mstreportfile = ""

    End Sub
    ''' <summary>
    ''' Init runs first because it clears mxmlfilename. The path passed in is stored afterwards and
    ''' is returned unchanged by ConfigFile.
    ''' </summary>
    Friend Sub New(ByVal xmlfile As String)
        'initialize members
        Init()

        mxmlfilename = xmlfile
    End Sub
    Friend ReadOnly Property ReportFile() As String
        Get
            Return mstreportfile
        End Get
    End Property
    Friend ReadOnly Property ConfigFile() As String
        Get
            Return mxmlfilename
        End Get
    End Property
    Friend ReadOnly Property FileNameCount() As Integer
        Get
            Return mfncount
        End Get

    End Property
    Friend ReadOnly Property TestScriptCount() As Integer
        Get
            Return mtsncount
        End Get

    End Property
    Friend ReadOnly Property XsltFileCount() As Integer
        Get
            Return mxsltcount
        End Get

    End Property

    ''' <summary>
    ''' Common lookup for the three recent lists. An unknown list type or an index outside the list
    ''' throws a plain Exception carrying one of the messages above.
    ''' </summary>
    Private Function GetFileName(ByVal index As Integer, ByVal enumIndex As FileNameTypeEnum) As String
        Dim ndxmax As Integer
        Dim names() As String

        Select Case enumIndex

            Case FileNameTypeEnum.fnFileNames
                ndxmax = mfncount
                names = mfilenames

            Case FileNameTypeEnum.fnTestScriptName
                ndxmax = mtsncount
                names = mtestscriptnames

            Case FileNameTypeEnum.fnUserDefinedXSLTFileName
                ndxmax = mxsltcount
                names = mxsltfilenames

            Case Else
                Throw New Exception(INVALIDINDEXTYPE)
        End Select

        ' The bound is the live count, not the array length, so a stale or empty slot is never
        ' returned. Example: with count=3, index 3 throws even though the array has 11 slots.
        If (index < 0) Or (index >= ndxmax) Then
            Throw New Exception(INVALIDINDEX)
        End If

        Return names(index)


    End Function
    ''' <summary>
    ''' Valid indexes run from 0 to FileNameCount-1. Anything else throws an Exception with
    ''' INVALIDINDEX.
    ''' </summary>
    Friend ReadOnly Property FileName(ByVal index As Integer) As String
        Get
            Return GetFileName(index, FileNameTypeEnum.fnFileNames)
        End Get

    End Property
    Friend ReadOnly Property TestScriptName(ByVal index As Integer) As String
        Get
            Return GetFileName(index, FileNameTypeEnum.fnTestScriptName)
        End Get

    End Property
    Friend ReadOnly Property XSLTFileName(ByVal index As Integer) As String
        Get
            Return GetFileName(index, FileNameTypeEnum.fnUserDefinedXSLTFileName)
        End Get

    End Property
    Friend Property TestMethod() As TestMethodEnum
        Get
            Return mtestmethod
        End Get
        Set(ByVal value As TestMethodEnum)
            mtestmethod = value
        End Set
    End Property
    Friend Property RunType() As RunTypeEnum
        Get
            Return mruntype
        End Get
        Set(ByVal value As RunTypeEnum)
            mruntype = value
        End Set
    End Property
    ''' <summary>
    ''' Any string is accepted and is written as the text of the CommandLine element by Output.
    ''' </summary>
    Friend Property CommandLine() As String
        Get
            Return mstcommandline
        End Get
        Set(ByVal Value As String)

            mstcommandline = Value

        End Set
    End Property
    ''' <summary>
    ''' No range check is made here. Output writes the value with ToString into the DelayStart
    ''' attribute.
    ''' </summary>
    Friend Property DelayStart() As Integer
        Get
            Return mdelaystart
        End Get
        Set(ByVal Value As Integer)
            mdelaystart = Value
        End Set
    End Property
    Friend Property Completion() As Integer
        Get
            Return mcompletion
        End Get
        Set(ByVal Value As Integer)
            mcompletion = Value
        End Set
    End Property
    Friend Property AllowAbort() As Boolean
        Get
            Return mbAllowAbort
        End Get
        Set(ByVal Value As Boolean)
            mbAllowAbort = Value
        End Set
    End Property
    Friend Property ReportInNewWindow() As Boolean
        Get
            Return mbOutputInNewWindow
        End Get
        Set(ByVal Value As Boolean)
            mbOutputInNewWindow = Value
        End Set
    End Property
    Friend Property UseAlternateFile() As Boolean
        Get
            Return mbAlternateXSLT
        End Get
        Set(ByVal Value As Boolean)
            mbAlternateXSLT = Value
        End Set
    End Property

    ''' <summary>
    ''' Appends at the end of one list. The count, capacity and array are ByRef, so the new count, a
    ''' raised capacity and the reallocated array all go back to the instance fields named by the
    ''' wrapper. Returns the new count, which is the new item's index plus one.
    ''' </summary>
    Private Function InsertFile(ByVal filename As String, ByRef count As Integer, _
            ByRef maxsize As Integer, ByRef names() As String) As Integer

        ' Grows by ARRAYGROWSIZE once the count reaches the capacity. ReDim Preserve keeps the
        ' existing names and replaces the caller's array reference.
        If count >= maxsize Then

            maxsize = maxsize + ARRAYGROWSIZE
            ReDim Preserve names(maxsize)
        End If

        names(count) = filename

        count = count + 1

        Return count


    End Function
    ''' <summary>
    ''' Adds the name without any duplicate check. FindFileName can be called first to avoid
    ''' repeats.
    ''' </summary>
    Friend Function AddFileName(ByVal filename As String) As Integer
        Return InsertFile(filename, mfncount, mfnmaxsize, mfilenames)
    End Function
    Friend Function AddTestScriptName(ByVal testscript As String) As Integer
        Return InsertFile(testscript, mtsncount, mtsnmaxsize, mtestscriptnames)

    End Function
    Friend Function AddXsltFileName(ByVal xsltfilename As String) As Integer
        Return InsertFile(xsltfilename, mxsltcount, mxsltmaxsize, mxsltfilenames)

    End Function
    ''' <summary>
    ''' Inserts at a position. The index may equal the count, which appends. Example: with A,B,C and
    ''' index 1, the loop copies C to slot 3 and B to slot 2, X goes into slot 1, and the list
    ''' becomes A,X,B,C with count 4.
    ''' </summary>
    Private Function InsertFile(ByVal filename As String, ByVal index As Integer, _
            ByRef count As Integer, ByRef maxsize As Integer, ByRef names() As String) As Integer

        ' Index is checked against count, not count-1, so the position right after the last item
        ' is allowed.
        If (index < 0) Or (index > count) Then
            Throw New Exception(INVALIDINDEX)
        End If

        ' Capacity follows the same growth rule as the append overload, before any item is
        ' shifted.
        If count >= maxsize Then
            maxsize = maxsize + ARRAYGROWSIZE
            ReDim Preserve names(maxsize)
        End If

        Dim cnt As Integer
        ' Shifting runs from the end toward the index so that no name is overwritten before it has
        ' been copied. When index equals count, the loop body never runs.
        For cnt = count - 1 To index Step -1
            names(cnt + 1) = names(cnt)
        Next

        names(index) = filename
        count = count + 1

        Return count

    End Function
    Public Function InsertFileName(ByVal filename As String, ByVal index As Integer) As Integer
        Return InsertFile(filename, index, mfncount, mfnmaxsize, mfilenames)
    End Function
    Public Function InsertTestScriptName(ByVal testscript As String, ByVal index As Integer) As Integer
        Return InsertFile(testscript, index, mtsncount, mtsnmaxsize, mtestscriptnames)
    End Function
    Public Function InsertXSLTFileName(ByVal xsltfilename As String, ByVal index As Integer) As Integer
        Return InsertFile(xsltfilename, index, mxsltcount, mxsltmaxsize, mxsltfilenames)
    End Function
    ''' <summary>
    ''' The array is passed ByVal, but its elements are still changed in place because only the
    ''' reference is copied. Only the count needs ByRef. Capacity is never reduced.
    ''' </summary>
    Private Function RemoveFile(ByVal index As Integer, ByRef count As Integer, ByVal names() As String) As Integer

        If (index < 0) Or (index >= count) Then
            Throw New Exception(INVALIDINDEX)
        End If

        ' The count drops before shifting. Example: removing index 1 from A,B,C,D sets count to 3,
        ' copies C to slot 1 and D to slot 2, and leaves the list as A,C,D; a stale D stays in
        ' slot 3, out of reach of every accessor.
        count = count - 1

        Dim cnt As Integer
        For cnt = index To count - 1
            names(cnt) = names(cnt + 1)
        Next

        Return count

    End Function
    Public Function RemoveFileName(ByVal index As Integer) As Integer
        Return RemoveFile(index, mfncount, mfilenames)

    End Function
    Public Function RemoveTestScriptName(ByVal index As Integer) As Integer
        Return RemoveFile(index, mtsncount, mtestscriptnames)
    End Function
    Public Function RemoveXSLTFileName(ByVal index As Integer) As Integer
        Return RemoveFile(index, mxsltcount, mxsltfilenames)

    End Function
    ''' <summary>
    ''' Reallocates at the current capacity rather than the initial 10, which also drops any stale
    ''' entries.
    ''' </summary>
    Public Sub RemoveAllFileName()
        ReDim mfilenames(mfnmaxsize)
        mfncount = 0

    End Sub
    Public Sub RemoveAllTestScriptName()
        ReDim mtestscriptnames(mtsnmaxsize)
        mtsncount = 0

    End Sub
    Public Sub RemoveAllXSLTFileName()
        ReDim mxsltfilenames(mxsltmaxsize)
        mxsltcount = 0

    End Sub
    ''' <summary>
    ''' Linear scan of the live entries only. Returns the first matching index, or -1. The
    ''' ignorecase flag is handed to String.Compare, which compares using the current culture.
    ''' </summary>
    Private Function FindFileName(ByVal filename As String, ByVal ignorecase As Boolean,
                      ByVal maxndx As Integer, ByVal names() As String) As Integer
        Dim index As Integer
        For index = 0 To maxndx - 1
            If (String.Compare(filename, names(index), ignorecase) = 0) Then
                Return index
            End If
        Next
        Return -1
    End Function
    Public Function FindFileName(ByVal filetofind As String, ByVal ignorecase As Boolean) As Integer
        Return FindFileName(filetofind, ignorecase, mfncount, mfilenames)
    End Function
    Public Function FindTestScriptName(ByVal filetofind As String, ByVal ignorecase As Boolean) As Integer
        Return FindFileName(filetofind, ignorecase, mtsncount, mtestscriptnames)
    End Function
    Public Function FindXSLTFileName(ByVal filetofind As String, ByVal ignorecase As Boolean) As Integer
        Return FindFileName(filetofind, ignorecase, mxsltcount, mxsltfilenames)
    End Function
    ''' <summary>
    ''' Builds a fresh document on each call. Under the root, RecentTests holds FileNames and then
    ''' TestScriptNames elements in list order. Options holds TestMethod, Run, AllowAbort,
    ''' ReportInNewWindow, an XSLT group, TimeOut and CommandLine, in that order.
    ''' </summary>
    Public Function Output() As System.Xml.XmlDocument
        Dim xmldoc As System.Xml.XmlDocument
        Dim element As System.Xml.XmlElement
        Dim parentelement As System.Xml.XmlElement
        Dim childelement As System.Xml.XmlElement
        Dim attrib As System.Xml.XmlAttribute
        Dim index As Integer

        Try

            xmldoc = New System.Xml.XmlDocument
            element = xmldoc.CreateElement(MYXMLROOT)

            xmldoc.AppendChild(element)

            ' parentelement tracks the section that the next elements go into. It is reassigned
            ' when the Options section starts.
            element = xmldoc.CreateElement(MYXMLTEST)
            parentelement = element
            xmldoc.DocumentElement.AppendChild(element)

            'now add childs
            For index = 0 To mfncount - 1
                ' File names go through InnerText, which escapes characters such as & and <. The
                ' fixed option words below use InnerXml, which is parsed as markup, and they
                ' contain no such characters.
                element = xmldoc.CreateElement(MYXMLFILENAME)
                element.InnerText = mfilenames(index)
                parentelement.AppendChild(element)
            Next

            'now add testscript names
            For index = 0 To mtsncount - 1
                element = xmldoc.CreateElement(MYXMLTSCRIPTNAME)
                element.InnerText = mtestscriptnames(index)
                parentelement.AppendChild(element)
            Next


            element = xmldoc.CreateElement(MYXMLOPTIONS)
            parentelement = element
            xmldoc.DocumentElement.AppendChild(element)

            element = xmldoc.CreateElement(MYXMLMETHOD)
            ' Any value other than TESTCLASS is written as Script. The run type check below
            ' likewise writes AllTest for every value other than RUNSINGLETEST.
            If mtestmethod = TestMethodEnum.TESTCLASS Then
                element.InnerXml = MYXMLCLASS
            Else
                element.InnerXml = MYXMLSCRIPT
            End If
            parentelement.AppendChild(element)


            element = xmldoc.CreateElement(MYXMLRUNTYPE)
            If mruntype = RunTypeEnum.RUNSINGLETEST Then
                element.InnerXml = MYXMLSINGLETEST
            Else
                element.InnerXml = MYXMLALLTEST
            End If
            parentelement.AppendChild(element)

            element = xmldoc.CreateElement(MYXMLABORT)
            If mbAllowAbort Then
                element.InnerXml = XMLTRUE
            Else
                element.InnerXml = XMLFALSE
            End If
            parentelement.AppendChild(element)

            element = xmldoc.CreateElement(MYXMLNEWWINDOW)
            If mbOutputInNewWindow Then
                element.InnerXml = XMLTRUE
            Else
                element.InnerXml = XMLFALSE
            End If
            parentelement.AppendChild(element)

            'Create alternate XSLT section
            childelement = xmldoc.CreateElement(MYXMLXSLT)

            ' The XSLT group is filled first, with the flag and then every recent XSLT name, and
            ' is attached to Options only after it is complete.
            element = xmldoc.CreateElement(MYXMLALTERNATE)
            If mbAlternateXSLT Then
                element.InnerXml = XMLTRUE
            Else
                element.InnerXml = XMLFALSE
            End If
            childelement.AppendChild(element)

            'now add xslt file listing
            For index = 0 To mxsltcount - 1
                element = xmldoc.CreateElement(MYXMLXSLTRECENT)
                element.InnerText = mxsltfilenames(index)
                childelement.AppendChild(element)
            Next

            parentelement.AppendChild(childelement)


            'Implement time out section
            element = xmldoc.CreateElement(MYXMLTIMEOUT)
            ' Both numbers become attributes of a single TimeOut element, e.g. DelayStart="1000"
            ' and Completion="5000" with the defaults.
            attrib = xmldoc.CreateAttribute(MYXMLDELAY)
            attrib.Value = mdelaystart.ToString
            element.SetAttributeNode(attrib)

            attrib = xmldoc.CreateAttribute(MYXMLCOMPLETION)
            attrib.Value = mcompletion.ToString
            element.SetAttributeNode(attrib)

            parentelement.AppendChild(element)

            element = xmldoc.CreateElement(MYXMLCMDLINE)
            element.InnerText = mstcommandline
            parentelement.AppendChild(element)

        Catch ex As Exception
            Throw ex
        End Try
        Return xmldoc

    End Function
    ''' <summary>
    ''' Walks the reader forward, matching xmlnodes as a path of element names from the root
    ''' (case-insensitive), and then checks the attributes of the element at the end of that path.
    ''' xmlattribs alternates names and expected values. For {"a","1","b"}, attribute a must equal
    ''' 1, and True is returned as soon as b is found by name, with the ByRef reader left on that
    ''' attribute so the caller can read its Value.
    ''' </summary>
    Public Shared Function MyXMLTextSearch(ByRef xmlreader As System.Xml.XmlTextReader, _
                    ByVal xmlnodes() As String, ByVal xmlattribs As String()) As Boolean

        Dim nodendx As Integer
        Dim reread As Boolean           'line needs to be re-read
        Dim nodendxmax As Integer       'limit of nodes to index to
        Dim attribndxmax As Integer     'limit of current attribute index
        Dim cnt As Integer
        Dim read As Boolean

        MyXMLTextSearch = False
        reread = False
        Try

            ' nodendx is never assigned before the loop, so it starts at 0 and matching begins at
            ' the root depth.
            nodendxmax = xmlnodes.Length
            attribndxmax = xmlattribs.Length
            read = True

            ' reread means that the current node is not wanted. Skip then jumps past it and its
            ' whole subtree instead of reading into its children, and reaching EOF ends the loop.
            While (read)
                If reread Then
                    xmlreader.Skip()
                    read = Not xmlreader.EOF
                    reread = False
                Else
                    read = xmlreader.Read()
                End If
                ' A start element at the depth being matched whose name fits moves matching one
                ' level deeper. A non-matching node at that depth, or any node deeper than it, is
                ' skipped. Rising above that depth means that a matched parent has closed, so
                ' matching restarts from the new depth.
                If xmlreader.Depth = nodendx Then
                    'at current depth, so match current node
                    If xmlreader.IsStartElement Then
                        If (String.Compare(xmlreader.Name, xmlnodes(nodendx), True) = 0) Then

                            'At the correct level so update info
                            nodendx = nodendx + 1

                            ' The full path has matched, so attribute pairs are checked. Whatever
                            ' the outcome, nodendx is stepped back afterwards so that later
                            ' siblings with the same name are tried too.
                            If nodendx = nodendxmax Then
                                'found the node, need to check attribs now
                                cnt = 0

                                While cnt < attribndxmax
                                    Dim loopdone As Boolean = False
                                    ' Moves forward through the attributes until the wanted name
                                    ' appears. If the name is not present, this pair ends the
                                    ' check for this element.
                                    While Not loopdone AndAlso xmlreader.MoveToNextAttribute
                                        If String.Compare(xmlattribs(cnt), xmlreader.Name, True) = 0 Then
                                            loopdone = True
                                        End If

                                    End While

                                    ' The found attribute is the final entry to check when cnt+2
                                    ' exceeds the list length, i.e. a trailing name without a
                                    ' value, and in that case the function returns True at once.
                                    If loopdone Then
                                        'figure out if the attribute matches
                                        If cnt + 2 > attribndxmax Then
                                            MyXMLTextSearch = True
                                            Exit Function
                                        End If

                                        ' Values are compared case-insensitively. On a match,
                                        ' MoveToElement returns to the element so that the next
                                        ' name is searched from the first attribute again. A
                                        ' mismatch abandons this element.
                                        If String.Compare(xmlreader.Value, xmlattribs(cnt + 1), True) = 0 Then
                                            'first inner element matches, so go to next one
                                            cnt = cnt + 2       'go to next pair of elements
                                            xmlreader.MoveToElement()
                                        Else
                                            'attribute doesn't match, so ignore remainder of this document
                                            cnt = attribndxmax
                                        End If
                                    Else
                                        'no more attributes, just end loop
                                        cnt = attribndxmax
                                    End If
                                End While

                                'Bring node index back
                                nodendx = nodendx - 1

                            End If
                        Else
                            'go down one level, not looking for this node
                            reread = True
                        End If
                    Else
                        'go down one level, not looking for this node
                        reread = True
                    End If

                ElseIf xmlreader.Depth < nodendx Then
                    'went to parent element, so reset index since we need to output a node again
                    nodendx = xmlreader.Depth
                Else
                    'go down one level, not looking for this node
                    reread = True

                End If
            End While

        Catch ex As Exception
            Throw ex
        End Try
        ' Reached when the document is read to the end without the True condition being met.
        Return False
    End Function

End Class

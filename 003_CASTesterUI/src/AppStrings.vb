' Collects the launcher's fixed text in one module: lookup words and separators, window titles,
' file dialog filters, command-line switches, resource and type names, and message and caption
' text, so that other code refers to these values by name instead of repeating literals. The
' entries above the constants are Friend fields, not Const, so any code in the assembly can still
' reassign them at run time. The Const entries are fixed when the code is compiled.
Option Strict On
Module AppStrings

    Friend WebsiteUrl As String = "http://www.ralnorix.com"

    'Portal selections
    Friend DlsPrefix As String = "dls"
    Friend UnPrefix As String = "un"
    Friend InstallWord As String = "install"
    Friend HostWord As String = "host"
    Friend AsmxWord As String = "asmx"
    Friend InternalWord As String = "internal"
    Friend ExitWord As String = "Exit"

    'Xml tag/attribute retrieval information
    Friend LicenseWord As String = "license"
    ''' <summary>
    ''' Leading and trailing spaces are part of the value, so it matches only where the word stands
    ''' between two spaces. IsWord below likewise keeps its trailing space.
    ''' </summary>
    Friend CodeSeparator As String = " code "
    Friend DlsServerName As String = "DlsServer"
    Friend DeWord As String = "de"
    Friend PasswordWord As String = "password"
    Friend IsWord As String = "is "
    Friend ActivatorWord As String = "activator"
    Friend BugWord As String = "bug"
    Friend UserWord As String = "user"

    'field seperation information
    Friend ForwardSlash As String = "/"
    ''' <summary>
    ''' Visual Basic string literals have no escape sequences, so this is a single backslash
    ''' character.
    ''' </summary>
    Friend BackSlash As String = "\"
    Friend DotSeparator As String = "."
    Friend ColonSeparator As String = ":"
    Friend WriteMode As String = "w"

    ''' <summary>
    ''' The demo title is the plain title followed by a suffix. The two are separate literals, so a
    ''' change to one must be copied to the other by hand.
    ''' </summary>
    Friend Const AppTitle As String = "CAS/Tester Launcher"
    Friend Const DemoAppTitle As String = "CAS/Tester Launcher - DEMO Edition"
    ''' <summary>
    ''' Composite format string for String.Format: {0:000} pads the number to at least three digits,
    ''' so 7 gives \CasReport007.xml and 1234 gives \CasReport1234.xml. The leading backslash lets
    ''' the result be appended straight to a folder path that has no trailing separator.
    ''' </summary>
    Friend Const ReportFileFormat As String = "\CasReport{0:000}.xml"
    Friend Const HtmExtension As String = ".htm"
    ''' <summary>
    ''' Manifest resource names end in .resources and the matching type names do not. Each resource
    ''' constant is paired with the type constant on the next line.
    ''' </summary>
    Friend Const ClassTemplateResourceName As String = "CASTesterUI.ClassTemplateDescription.resources"
    Friend Const ClassTemplateTypeName As String = "CASTesterUI.ClassTemplateDescription"
    Friend Const ClassTemplateFilterResourceName As String = "CASTesterUI.ClassTemplateDescriptionFilter.resources"
    Friend Const ClassTemplateFilterTypeName As String = "CASTesterUI.ClassTemplateDescriptionFilter"
    Friend Const ConstructorName As String = "Constructor"
    Friend Const ExecutableName As String = "Ralnorix.CASTester11.exe"
    Friend Const DemoExpiredMessage As String = "This demo edition of CAS/Tester has expired."
    ''' <summary>
    ''' Switches ending in = carry their value directly after the sign, with no space, e.g. /TT=
    ''' followed at once by the timeout number.
    ''' </summary>
    Friend Const StartTimeArg As String = "/ST="
    Friend Const ClassArg As String = "/CL="
    Friend Const TestArg As String = "/TE="
    Friend Const TestTimeoutArg As String = "/TT="
    ''' <summary>
    ''' These two switches end in a space instead of =, so their value follows as a separate token
    ''' after the switch.
    ''' </summary>
    Friend Const AssemblyFileArg As String = "/AF "
    Friend Const HtmlReportArg As String = "/HR "
    Friend Const AbortArg As String = "/AR="
    ''' <summary>
    ''' File dialog filter format: description and pattern alternate, separated by |, and several
    ''' patterns within one entry are separated by ;.
    ''' </summary>
    Friend Const TestScriptFilter As String = "Test Scripts|*.vb;*.cs|All files|*.*"
    Friend Const AssemblyFilter As String = "Assembly files|*.exe;*.dll|All files|*.*"
    Friend Const TransformFilter As String = "Transformation files|*.xslt;*.dll|All files|*.*"
    Friend Const SelectSingleTestPrompt As String = "Select a Single Test name to run"
    Friend Const MissingTemplateResourceMessage As String = "Missing ClassTemplateDescription resource"
    Friend Const ResourceErrorMessage As String = "Error occurred retrieving localized resource"
    Friend Const AssemblyNotFoundMessage As String = "Assembly selected was not found"
    Friend Const InvalidAssemblyMessage As String = "Assembly selected is not a valid .NET Assembly"
    Friend Const ScriptNotFoundMessage As String = "The TestScript file selected was not found"
    Friend Const SelectTestNameMessage As String = "Please select a Test Name to run"
    Friend Const XsltNotFoundMessage As String = "The XSLT file selected was not found"
    Friend Const AlternateXsltPrompt As String = "Please specify the XSLT file to use as an alternate report template."
    Friend Const TimeoutRangeMessage As String = "Please specify a timeout value greater than or equal to 0"
    Friend Const ExecuteErrorPrefix As String = "Unable to execute CAS/Tester: "
    Friend Const LicenseErrorMessage As String = "CAS/Tester encountered a license error. Either the license certificate is invalid or the evaluation period has expired."
    Friend Const LicenseFileMissingMessage As String = "CAS/Tester license certificate file not found."
    Friend Const LicenseErrorTitle As String = "CAS/Tester License Error"
    Friend Const FileNotFoundTitle As String = "File Not Found"
    Friend Const InvalidAssemblyTitle As String = "Invalid Assembly File"
    Friend Const AssemblyInfoErrorMessage As String = "Error occurred loading Assembly File information"
    Friend Const AddInName As String = "CASTesterAddIn"
    Friend Const AddInConnectName As String = "CASTesterAddIn.Connect"
    Friend Const AddInConnectClassName As String = "CASTesterAddIn.Connect.CASTesterAddIn"
    Friend Const AddInDescription As String = "Launches the Addin for CAS/Tester"
    Friend Const ToolsName As String = "Tools"
    Friend Const OutputTypeName As String = "OutputType"
    Friend Const OutputPathName As String = "OutputPath"
    Friend Const FullPathName As String = "FullPath"
    Friend Const OutputFileNameName As String = "OutputFileName"
    Friend Const StartArgumentsName As String = "StartArguments"
    ''' <summary>
    ''' Holds the same value as HtmExtension above. The two are separate constants, so editing one
    ''' leaves the other unchanged.
    ''' </summary>
    Friend Const HtmFileExtension As String = ".htm"
    Friend Const XmlFileExtension As String = ".xml"
    Friend Const ColonText As String = ":"
    Friend Const DisconnectErrorPrefix As String = "Error in Disconnect: "
    Friend Const AddInPlacementErrorPrefix As String = "Error in placing Addin for CAS/Tester: "
    Friend Const ReportOpenErrorPrefix As String = "Could not open report file "
    Friend Const ReportMissingMessage As String = "Report file missing"
    Friend Const FileOpenErrorTitle As String = "Error opening file"
    Friend Const NoResourcesDescription As String = "Denies all resources. Execution not blocked."

End Module

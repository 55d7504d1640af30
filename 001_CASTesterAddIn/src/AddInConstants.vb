''' <summary>
''' Holds the fixed strings used across the add-in: window titles, report file naming, resource
''' names, the tester executable name and its command-line switches, file dialog filters, user
''' messages, registration identifiers, project property names and report extensions. Connect reads
''' several of them through the root namespace, such as CASTesterAddIn.AppTitle, DriveSeparator,
''' HtmExtension, XmlExtension and the report error texts. Every member is Friend, so the values are
''' visible only inside this assembly.
''' </summary>
Module AddInConstants
    Friend Const AppTitle As String = "CAS/Tester Launcher"
    Friend Const DemoAppTitle As String = "CAS/Tester Launcher - DEMO Edition"
    ''' <summary>
    ''' Composite format string: the number is padded to three digits, so formatting it with 7 gives
    ''' "\CasReport007.xml". The leading backslash lets the result be appended to a folder path that
    ''' has no trailing separator.
    ''' </summary>
    Friend Const ReportFileNameFormat As String = "\CasReport{0:000}.xml"
    Friend Const HtmlExtension As String = ".htm"

    'Define the name of the resource containing the template class description
    Friend Const ClassTemplateResourcesName As String = "CASTesterAddIn.ClassTemplateDescription.resources"
    Friend Const ClassTemplateResourceBaseName As String = "CASTesterAddIn.ClassTemplateDescription"
    Friend Const ClassTemplateResourceFile As String = "CASTesterAddIn.ClassTemplateDescription.resources"
    Friend Const ConstructorName As String = "Constructor"

    'Const Declaration for Launcher
    Friend Const TesterExecutableName As String = "Ralnorix.CASTester.exe"

    'Define Web Service endpoint
    Friend Const ActivatorServiceUrl As String = "http://licensing.example/LicenseServer/activator.asmx"

    'Define demo expired message
    Friend Const DemoExpiredMessage As String = "This demo edition of CAS/Tester has expired."

    '### CONST DECLARATIONS FOR RUNNING CAS TESTER TO RUN TESTS ####
    Friend Const StartTimeSwitch As String = "/ST="
    Friend Const ClassSwitch As String = "/CL="
    Friend Const TestSwitch As String = "/TE="
    Friend Const TimeoutSwitch As String = "/TT="
    Friend Const AssemblyFileSwitch As String = "/AF "
    Friend Const HtmlReportSwitch As String = "/HR "
    Friend Const AllowAbortSwitch As String = "/AR="
    ''' <summary>
    ''' File dialog filters are description|pattern pairs separated by "|", with several patterns in
    ''' one pair separated by ";".
    ''' </summary>
    Friend Const TestScriptFileFilter As String = "Test Scripts|*.vb;*.cs|All files|*.*"
    Friend Const AssemblyFileFilter As String = "Assembly files|*.exe;*.dll|All files|*.*"
    Friend Const TransformFileFilter As String = "Transformation files|*.xslt;*.dll|All files|*.*"
    Friend Const SelectSingleTestMessage As String = "Select a Single Test name to run"

    'Error Messages
    Friend Const MissingTemplateResourceMessage As String = "Missing ClassTemplateDescription resource"
    Friend Const LocalizedResourceErrorMessage As String = "Error occurred retrieving localized resource"
    Friend Const AssemblyNotFoundMessage As String = "Assembly selected was not found"
    Friend Const InvalidAssemblyMessage As String = "Assembly selected is not a valid .NET Assembly"
    Friend Const TestScriptNotFoundMessage As String = "The TestScript file selected was not found"
    Friend Const SelectTestNameMessage As String = "Please select a Test Name to run"
    Friend Const XsltNotFoundMessage As String = "The XSLT file selected was not found"
    Friend Const SpecifyXsltMessage As String = "Please specify the XSLT file to use as an alternate report template."
    Friend Const InvalidTimeoutMessage As String = "Please specify a timeout value greater than or equal to 0"
    Friend Const ExecuteFailedMessage As String = "Unable to execute CAS/Tester: "

    Friend Const LicenseErrorMessage As String = "CAS/Tester encountered a license error. Either the license certificate is invalid or the evaluation period has expired."
    Friend Const LicenseErrorTitle As String = "CAS/Tester License Error"

    Friend Const FileNotFoundTitle As String = "File Not Found"
    Friend Const InvalidAssemblyTitle As String = "Invalid Assembly File"
    Friend Const AssemblyInfoErrorMessage As String = "Error occurred loading Assembly File information"

    'Add-in registration
    Friend Const AddInName As String = "CASTesterAddIn"
    ''' <summary>
    ''' Same value as the GuidAttribute on Connect, and AddInProgId matches its ProgIdAttribute.
    ''' </summary>
    Friend Const AddInGuid As String = "44AA2FA8-800E-405E-A0A7-ACB1B0E8659F"
    Friend Const AddInProgId As String = "CASTesterAddIn.Connect"
    ''' <summary>
    ''' The IDE names a command added with AddNamedCommand as ProgID plus "." plus the short name,
    ''' so this equals AddInProgId &amp; "." &amp; AddInName; Connect.Exec and QueryStatus compare
    ''' against this full name.
    ''' </summary>
    Friend Const AddInCommandName As String = "CASTesterAddIn.Connect.CASTesterAddIn"
    Friend Const AddInDescription As String = "Launches the Addin for CAS/Tester"
    Friend Const ToolsMenuName As String = "Tools"

    'Project properties
    Friend Const OutputTypeProperty As String = "OutputType"
    Friend Const OutputPathProperty As String = "OutputPath"
    Friend Const FullPathProperty As String = "FullPath"
    Friend Const OutputFileNameProperty As String = "OutputFileName"
    Friend Const StartArgumentsProperty As String = "StartArguments"

    'Report files
    Friend Const HtmExtension As String = ".htm"
    Friend Const XmlExtension As String = ".xml"
    ''' <summary>
    ''' A colon at index 1 or later in an output path is taken as a drive-qualified absolute path;
    ''' see EnumerateValidProjects.
    ''' </summary>
    Friend Const DriveSeparator As String = ":"

    'Add-in messages
    Friend Const DisconnectErrorPrefix As String = "Error in Disconnect: "
    Friend Const PlacementErrorPrefix As String = "Error in placing Addin for CAS/Tester: "
    Friend Const OpenReportErrorPrefix As String = "Could not open report file "
    Friend Const ReportMissingTitle As String = "Report file missing"
    Friend Const OpenFileErrorTitle As String = "Error opening file"
    Friend Const ResourceDenialDescription As String = "Denies all resources. Execution not blocked."

End Module

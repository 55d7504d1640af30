Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace SampleConsoleApp
    Module Module1

        Private Declare Auto Function GetCursorPos Lib "user32.dll" (ByRef pt As POINT) As Boolean

        ''' <summary>
        ''' The x-then-y field order matches the Win32 POINT layout that GetCursorPos fills.
        ''' </summary>
        Private Structure POINT
            Dim x As Integer
            Dim y As Integer
        End Structure

        ''' <summary>
        ''' The clipboard calls in case 2 need a single-threaded apartment, so this attribute must
        ''' stay on Main.
        ''' </summary>
        <STAThread()> _
        Sub Main()
            'This small sample illustrates redirection from the Command Line.
            'Normally, the batch files in the Samples\Util\CMD directory
            'are used to test this program individually.
            Dim commandLine As String = Command()
            Console.WriteLine("Command Line contains " & commandLine)
            Dim value As Integer
            Try
                ' A blank, non-numeric or out-of-range argument throws here and becomes -1, which
                ' falls to Case Else. A fractional argument is rounded, so "2.6" selects case 3.
                value = CInt(commandLine)
            Catch
                value = -1
            End Try
            Select Case value
                Case 0 ' Show the number of copies set for the default printer
                    Dim printDoc As New System.Drawing.Printing.PrintDocument()
                    Console.WriteLine("Print Pages " & printDoc.PrinterSettings.Copies.ToString())
                Case 1
                    'This example gets the value of a registry value by opening Registry.LocalMachine.
                    'It exports using Console.WriteLine. To run this sample type the following
                    'at the command line:  AccessRegistry 1
                    Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\7.0", False)
                    ' The 7.0 key is tried first, so if both versions are present only 2002 is
                    ' reported.
                    If (key Is Nothing) Then
                        key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\7.1", False)
                        If (key IsNot Nothing) Then
                            Console.WriteLine("Visual Studio 2003 is installed in " & key.GetValue("InstallDir").ToString())
                        End If
                    Else
                        Console.WriteLine("Visual Studio 2002 is installed in " & key.GetValue("InstallDir").ToString())
                    End If

                Case 2
                    'This illustrates getting clipboard data and displaying it on the console.
                    'This example must be run in -sta mode.
                    'Type at the command line:  AccessClipboard 2
                    Dim iData As IDataObject = Clipboard.GetDataObject()
                    If (iData.GetDataPresent(DataFormats.Text)) Then
                        Console.WriteLine("Clipboard contains " & CType(iData.GetData(DataFormats.Text), String))
                    Else
                        Console.WriteLine("Could not retrieve text data from the clipboard.")
                    End If
                Case 3
                    'This example opens a text file stream for reading.
                    'The file AssemblyInfo.vb is looked up in the folder above the one
                    'that holds the executable. To run this sample type the following at the command line:
                    'AccessTextFile 3
                    Dim theDirectory As String = Application.ExecutablePath
                    ' This cuts the file name off the executable path. For example,
                    ' C:\a\bin\app.exe becomes C:\a\bin.
                    theDirectory = theDirectory.Substring(0, theDirectory.LastIndexOf(IO.Path.DirectorySeparatorChar))
                    ' This keeps the parent folder with its trailing backslash, so C:\a\bin opens
                    ' C:\a\AssemblyInfo.vb. FileMode.Open throws if that file does not exist.
                    Dim sr As New StreamReader(New FileStream(theDirectory.Substring(0, theDirectory.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) + "AssemblyInfo.vb", FileMode.Open))
                    Dim s As String
                    ' Read and display the first line of the file.
                    s = sr.ReadLine()
                    sr.Close()
                    Console.WriteLine("First line of file contains " & s)

                Case 4
                    'This example determines the mouse coordinates.
                    'In this example, a Pinvoke is made to the user32.dll function GetCursorPos()
                    'which fills a POINT structure with x and y coordinates.
                    'To run this sample type the following at the command line:  AccessWin32 4
                    Dim p As POINT
                    Dim result As Boolean
                    result = GetCursorPos(p)
                    Console.WriteLine("Mouse Coordinates: x=" + p.x.ToString() + ", y=" + p.y.ToString())

                Case Else
                    Console.WriteLine("Invalid Command Line argument")
            End Select

            ' The exit code echoes the selected case, or -1 when the argument could not be
            ' converted.
            System.Environment.ExitCode = value

        End Sub ' Main

    End Module
End Namespace

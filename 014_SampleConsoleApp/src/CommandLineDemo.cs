/*
 * Runs one of five numbered system queries picked by the first command-line argument, prints the
 * result to the console, and returns that number as the process exit code. The choices read the
 * default printer's copy count, check the registry for two version keys, read clipboard text, read
 * the first line of a file found by walking up from the executable's folder, and read the mouse
 * position through a native call.
 */
namespace SampleConsoleApp
{
    using System;
    using System.Drawing.Printing;
    using System.Runtime.InteropServices;
    using Microsoft.Win32;
    public class CommandLineDemo
    {
        /// <summary>
        /// Clipboard access through Windows Forms needs a single-threaded apartment, which case 2
        /// depends on.
        /// </summary>
        [System.STAThread]
        static void Main(string[] args)
        {
            // Index 0 holds the program path, so the first user argument is at index 1.
            String[] lszArguments=Environment.GetCommandLineArgs();
            int nEnum;
            Console.WriteLine("Command Line contains "  + (lszArguments.Length > 1 ? lszArguments[1] : String.Empty));
            // A missing argument (index out of range), non-numeric text or an out-of-range number
            // all throw here and become -1, which falls to the default case.
            try
            {
                nEnum=Convert.ToInt32(lszArguments[1]);
            }
            catch
            {
                nEnum=-1;
            }
            switch(nEnum)
            {
                case 0:
                    PrintDocument printDoc = new PrintDocument();
                    Console.WriteLine("Print Pages " + printDoc.PrinterSettings.Copies.ToString());
                    break;
                case 1:
                    // The second key is tried only when the first is absent; if neither exists
                    // nothing is printed.
                    RegistryKey lPrepRegKey=Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\VisualStudio\\7.0",false);
                    if (lPrepRegKey != null)
                        Console.WriteLine("Visual Studio 2002 is installed in " + lPrepRegKey.GetValue("InstallDir").ToString());
                    else
                    {
                        lPrepRegKey=Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\VisualStudio\\7.1",false);
                        if (lPrepRegKey != null)
                            Console.WriteLine("Visual Studio 2003 is installed in " + lPrepRegKey.GetValue("InstallDir").ToString());
                    }
                    break;
                case 2:
                    System.Windows.Forms.IDataObject lDataObject = System.Windows.Forms.Clipboard.GetDataObject();
                    if (lDataObject.GetDataPresent(System.Windows.Forms.DataFormats.Text))
                       Console.WriteLine("Clipboard contains "  + (String) lDataObject.GetData(System.Windows.Forms.DataFormats.Text));
                    else
                       Console.WriteLine("Could not retrieve text data from the clipboard.");
                    break;
                case 3:
                    String lAssemblyFile;
                    System.IO.TextReader lTextReader;
                    lAssemblyFile = System.Windows.Forms.Application.ExecutablePath;
                    // With an executable at C:\a\b\bin\Debug\app.exe, this step gives
                    // C:\a\b\bin\Debug, the next gives C:\a\b\bin, and the open reads
                    // C:\a\b\AssemblyInfo.cs.
                    lAssemblyFile = lAssemblyFile.Substring(0, lAssemblyFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar));
                    lAssemblyFile = lAssemblyFile.Substring(0, lAssemblyFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar));
                    lTextReader = new System.IO.StreamReader(new System.IO.FileStream(lAssemblyFile.Substring(0, lAssemblyFile.LastIndexOf(System.IO.Path.DirectorySeparatorChar) + 1) + "AssemblyInfo.cs", System.IO.FileMode.Open));
                    lAssemblyFile = lTextReader.ReadLine();
                    lTextReader.Close();
                    Console.WriteLine("First line of file contains "  + lAssemblyFile);
                    break;
                case 4:
                    POINT lPosition=new POINT();
                    bool lResults = GetCursorPos(ref lPosition);
                    Console.WriteLine("Mouse Coordinates: x=" + lPosition.X + ", y=" + lPosition.Y);
                    break;
                default:
                    Console.WriteLine("Invalid Command Line argument");
                    break;
            }
            // An invalid argument therefore exits with -1.
            System.Environment.ExitCode=nEnum;
        }
        /// <summary>
        /// Two ints in this order match the layout of the native point that GetCursorPos fills in.
        /// </summary>
        internal struct POINT
        {
             public int X;
             public int Y;
        } 
        
        [DllImport("user32.dll", EntryPoint = "GetCursorPos", CharSet = CharSet.Auto)]
        static extern bool GetCursorPos(ref POINT pt);                
    }
}

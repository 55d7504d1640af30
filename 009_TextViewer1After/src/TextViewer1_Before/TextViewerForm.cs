/*
 * Runs a Windows Forms text viewer that loads text into a multiline text box from a chosen file, a
 * fixed web address or one of up to four recent-file menu entries, and can save the box's lines to
 * a file. The recent list lives in the text of MenuRecent1 to MenuRecent4, each prefixed with a
 * three-character "&n " tag, and FileHistoryCount says how many entries are in use. The Load
 * handler fills that list and the open dialog's starting folder from the current user's registry.
 * Opening a file through the dialog pushes it onto the list and, while CanAccessRegistry is true,
 * writes the list and folder back. Clicking a recent entry whose file is gone drops it and shifts
 * the later entries up.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using System.Net;

namespace TextViewer1_Before
{
	/// <summary>
	/// Main form of the text viewer.
	/// </summary>
	public class TextViewerForm : System.Windows.Forms.Form
	{
		internal System.Windows.Forms.MainMenu MainMenu1;
		internal System.Windows.Forms.MenuItem MenuItem1;
		internal System.Windows.Forms.MenuItem MenuItem2;
		internal System.Windows.Forms.MenuItem MenuItem7;
		internal System.Windows.Forms.MenuItem MenuItem8;
		internal System.Windows.Forms.MenuItem MenuItem3;
		internal System.Windows.Forms.MenuItem MenuRecent1;
		internal System.Windows.Forms.MenuItem MenuRecent2;
		internal System.Windows.Forms.MenuItem MenuRecent3;
		internal System.Windows.Forms.MenuItem MenuRecent4;
		internal System.Windows.Forms.MenuItem MenuItem9;
		internal System.Windows.Forms.MenuItem MenuItem4;
		internal System.Windows.Forms.MenuItem MenuItem5;
		internal System.Windows.Forms.MenuItem MenuItem6;
		internal System.Windows.Forms.TextBox TextBox1;
		/// <summary>
		/// Number of recent-file entries in use, from 0 to 4; entry n is shown by MenuRecentn, and
		/// its path is that item's text from index 3 on.
		/// </summary>
		private int FileHistoryCount;
		private const int MAX_PATHS=4;
		/// <summary>
		/// Set to false in the Load handler when reading the registry throws; the Select File
		/// handler then skips writing history and the last folder.
		/// </summary>
		private bool CanAccessRegistry;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;

		/// <summary>
		/// Only builds the controls; history and registry state are set later, in
		/// TextViewerForm_Load.
		/// </summary>
		public TextViewerForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// disposing is true on an explicit Dispose call, so the designer's component container
			// is released only then, while the base call runs in both cases.
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.MainMenu1 = new System.Windows.Forms.MainMenu();
			this.MenuItem1 = new System.Windows.Forms.MenuItem();
			this.MenuItem2 = new System.Windows.Forms.MenuItem();
			this.MenuItem7 = new System.Windows.Forms.MenuItem();
			this.MenuItem8 = new System.Windows.Forms.MenuItem();
			this.MenuItem3 = new System.Windows.Forms.MenuItem();
			this.MenuRecent1 = new System.Windows.Forms.MenuItem();
			this.MenuRecent2 = new System.Windows.Forms.MenuItem();
			this.MenuRecent3 = new System.Windows.Forms.MenuItem();
			this.MenuRecent4 = new System.Windows.Forms.MenuItem();
			this.MenuItem9 = new System.Windows.Forms.MenuItem();
			this.MenuItem4 = new System.Windows.Forms.MenuItem();
			this.MenuItem5 = new System.Windows.Forms.MenuItem();
			this.MenuItem6 = new System.Windows.Forms.MenuItem();
			this.TextBox1 = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// MainMenu1
			// 
			this.MainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.MenuItem1,
																					  this.MenuItem5});
			// 
			// MenuItem1
			// 
			this.MenuItem1.Index = 0;
			this.MenuItem1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.MenuItem2,
																					  this.MenuItem7,
																					  this.MenuItem8,
																					  this.MenuItem3,
																					  this.MenuRecent1,
																					  this.MenuRecent2,
																					  this.MenuRecent3,
																					  this.MenuRecent4,
																					  this.MenuItem9,
																					  this.MenuItem4});
			this.MenuItem1.Text = "&File";
			// 
			// MenuItem2
			// 
			this.MenuItem2.Index = 0;
			this.MenuItem2.Text = "&Select File...";
			this.MenuItem2.Click += new System.EventHandler(this.MenuItem2_Click);
			// 
			// MenuItem7
			// 
			this.MenuItem7.Index = 1;
			this.MenuItem7.Text = "&Get Text from Ralnorix Website";
			this.MenuItem7.Click += new System.EventHandler(this.MenuItem7_Click);
			// 
			// MenuItem8
			// 
			this.MenuItem8.Index = 2;
			this.MenuItem8.Text = "Save &As...";
			this.MenuItem8.Click += new System.EventHandler(this.MenuItem8_Click);
			// 
			// MenuItem3
			// 
			this.MenuItem3.Index = 3;
			this.MenuItem3.Text = "-";
			// 
			// MenuRecent1
			// 
			this.MenuRecent1.Enabled = false;
			this.MenuRecent1.Index = 4;
			this.MenuRecent1.Text = "Recent Files";
			this.MenuRecent1.Click += new System.EventHandler(this.MenuRecent1_Click);
			// 
			// MenuRecent2
			// 
			this.MenuRecent2.Index = 5;
			this.MenuRecent2.Text = "Recent Files2";
			this.MenuRecent2.Visible = false;
			this.MenuRecent2.Click += new System.EventHandler(this.MenuRecent2_Click);
			// 
			// MenuRecent3
			// 
			this.MenuRecent3.Index = 6;
			this.MenuRecent3.Text = "Recent Files3";
			this.MenuRecent3.Visible = false;
			this.MenuRecent3.Click += new System.EventHandler(this.MenuRecent3_Click);
			// 
			// MenuRecent4
			// 
			this.MenuRecent4.Index = 7;
			this.MenuRecent4.Text = "Recent Files4";
			this.MenuRecent4.Visible = false;
			this.MenuRecent4.Click += new System.EventHandler(this.MenuRecent4_Click);
			// 
			// MenuItem9
			// 
			this.MenuItem9.Index = 8;
			this.MenuItem9.Text = "-";
			// 
			// MenuItem4
			// 
			this.MenuItem4.Index = 9;
			this.MenuItem4.Text = "&Exit";
			this.MenuItem4.Click += new System.EventHandler(this.MenuItem4_Click);
			// 
			// MenuItem5
			// 
			this.MenuItem5.Index = 1;
			this.MenuItem5.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.MenuItem6});
			this.MenuItem5.Text = "&Options";
			// 
			// MenuItem6
			// 
			this.MenuItem6.Index = 0;
			this.MenuItem6.Text = "&Show Subform...";
			this.MenuItem6.Click += new System.EventHandler(this.MenuItem6_Click);
			// 
			// TextBox1
			// 
			this.TextBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.TextBox1.Multiline = true;
			this.TextBox1.Name = "TextBox1";
			this.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.TextBox1.Size = new System.Drawing.Size(480, 368);
			this.TextBox1.TabIndex = 2;
			this.TextBox1.Text = "";
			// 
			// TextViewerForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(476, 365);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.TextBox1});
			this.Menu = this.MainMenu1;
			this.Name = "TextViewerForm";
			this.Text = "Text Viewer - WinForm application for testing CAS/Tester";
			this.Load += new System.EventHandler(this.TextViewerForm_Load);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			Application.Run(new TextViewerForm());
		}

		/// <summary>
		/// Shared by the Load handler, which sets its starting folder, and the Select File handler,
		/// which shows it and reads FileName for the history.
		/// </summary>
		private OpenFileDialog openFileDialog1 = new OpenFileDialog();

		private void TextViewerForm_Load(object sender, System.EventArgs e)
		{
			RegistryKey BaseKey;
			// Starts as null so the closing check at the end can tell whether a key is still open.
			RegistryKey OurKey = null;

			FileHistoryCount=0;
			CanAccessRegistry=true;

			// Fallback starting folder, kept when no saved LastDir can be read.
			openFileDialog1.InitialDirectory=Application.StartupPath;
			try
			{
				BaseKey=Registry.CurrentUser;
				// OpenSubKey gives null when the key has never been created, as on a first run,
				// leaving the count at 0.
				OurKey=BaseKey.OpenSubKey(@"SOFTWARE\Ralnorix\CASTest\TextViewer1");
				if (OurKey!=null)
				{
					// LastDir is read before the history key is opened; if that value is missing,
					// ToString on null throws and the catch marks the registry as unusable.
					openFileDialog1.InitialDirectory=OurKey.GetValue("LastDir").ToString();
					OurKey.Close();
					OurKey=BaseKey.OpenSubKey(@"SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory");
					if (OurKey!=null)
					{
						// Count is stored as an int by the Select File handler, so this unboxing
						// cast matches; the count stays 0 unless the FileHistory key was opened,
						// so the loop below only reads from that key.
						FileHistoryCount=(int)OurKey.GetValue("Count");
					}
				}
			}
			catch
			{
				Console.WriteLine("TextViewer - Not able to access registry.  File history cannot be saved.");
				CanAccessRegistry=false;
			}
			// Entry i goes to menu item i+1 from registry value name i+1, so a Count of 3 fills
			// items 1 to 3 from values "1", "2" and "3"; a Count above 4 falls to the default
			// branch for the extra entries.
			for (int i=0;i<FileHistoryCount;i++)
			{
				switch (i)
				{
					case 0 :{
							// The "&1 " prefix makes 1 the access key and is exactly three
							// characters long, which is why every handler strips paths with
							// Substring(3).
							MenuRecent1.Text="&1 " + OurKey.GetValue((i+1).ToString()).ToString();
							MenuRecent1.Enabled=true;
							break;
						}
					case 1:{
							MenuRecent2.Text="&2 " + OurKey.GetValue((i+1).ToString()).ToString();
							MenuRecent1.Enabled=true;
							MenuRecent2.Visible=true;
							break;
						}
					case 2 :{
							MenuRecent3.Text="&3 " + OurKey.GetValue((i+1).ToString()).ToString();
							MenuRecent1.Enabled=true;
							MenuRecent3.Visible=true;
							break;
						}
					case 3:{
							MenuRecent4.Text="&4 " + OurKey.GetValue((i+1).ToString()).ToString();
							MenuRecent1.Enabled=true;
							MenuRecent4.Visible=true;
							break;
						}
					default:{
							break;
						}
				}
			}
			// OurKey can still be the base key when reading LastDir threw, or the FileHistory key;
			// it is null when either key was absent.
			if (OurKey!=null) OurKey.Close();
		}

		/// <summary>
		/// The reader is created inside the try so a missing or unreadable file is reported instead
		/// of thrown; the text box is only loaded on success.
		/// </summary>
		private void MenuRecent1_Click(object sender, System.EventArgs e)
		{
			StreamReader myFile;

			try
			{
				myFile=new StreamReader(MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3));
			}
			catch (FileNotFoundException)
			{
				MessageBox.Show("The file " + MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3) + " no longer exists.");
				// Removing entry 1 shifts each later path up one slot and hides the old last slot.
				// Example: with a count of 3 and paths A, B, C, entry 1 becomes B, entry 2 becomes
				// C, entry 3 is hidden and the count becomes 2. With one entry, item 1 stays
				// visible, so it is reset to the disabled placeholder.
				switch (FileHistoryCount)
				{
					case 1:
					{
						MenuRecent1.Text="Recent Files";
						MenuRecent1.Enabled=false;
						FileHistoryCount=0;
						break;
					}
					case 2:
					{
						MenuRecent1.Text="&1 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Visible=false;
						FileHistoryCount=1;
						break;
					}
					case 3:
					{
						MenuRecent1.Text="&1 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Text="&2 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Visible=false;
						FileHistoryCount=2;
						break;
					}
					case 4:
					{
						MenuRecent1.Text="&1 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Text="&2 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Text="&3 " + MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3);
						MenuRecent4.Visible=false;
						FileHistoryCount=3;
						break;
					}
						
				}
				return;
			}
			catch
			{
				// Any other failure, such as a permission error, leaves the list unchanged.
				MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", 
								"TextViewer1 Error");
				return;
			}
			TextBox1.Text=myFile.ReadToEnd();
			myFile.Close();
		}

		/// <summary>
		/// Same flow as MenuRecent1_Click, but only the entries after the second shift up; entry 1
		/// is left as it is.
		/// </summary>
		private void MenuRecent2_Click(object sender, System.EventArgs e)
		{
			StreamReader myFile;

			try
			{
				myFile=new StreamReader(MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3));
			}
			catch (FileNotFoundException)
			{
				MessageBox.Show("The file " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3) + " no longer exists.");
				switch (FileHistoryCount)
				{
					case 2:
					{
						MenuRecent2.Visible=false;
						FileHistoryCount=1;
						break;
					}
					case 3:
					{
						MenuRecent2.Text="&2 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Visible=false;
						FileHistoryCount=2;
						break;
					}
					case 4:
					{
						MenuRecent2.Text="&2 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Text="&3 " + MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3);
						MenuRecent4.Visible=false;
						FileHistoryCount=3;
						break;
					}
						
				}
				return;
			}
			catch
			{
				MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", 
					"TextViewer1 Error");
				return;
			}
			TextBox1.Text=myFile.ReadToEnd();
			myFile.Close();
		}

		/// <summary>
		/// Same flow for the third entry: a count of 3 just hides it, while a count of 4 moves
		/// entry 4 up first.
		/// </summary>
		private void MenuRecent3_Click(object sender, System.EventArgs e)
		{
			StreamReader myFile;

			try
			{
				myFile=new StreamReader(MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3));
			}
			catch (FileNotFoundException)
			{
				MessageBox.Show("The file " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3) + " no longer exists.");
				switch (FileHistoryCount)
				{
					case 3:
					{
						MenuRecent3.Visible=false;
						FileHistoryCount=2;
						break;
					}
					case 4:
					{
						MenuRecent3.Text="&3 " + MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3);
						MenuRecent4.Visible=false;
						FileHistoryCount=3;
						break;
					}
						
				}
				return;
			}
			catch
			{
				MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", 
					"TextViewer1 Error");
				return;
			}
			TextBox1.Text=myFile.ReadToEnd();
			myFile.Close();
		}

		/// <summary>
		/// The fourth entry is always the last in use, so removing it needs no shift: it is hidden
		/// and the count drops to 3.
		/// </summary>
		private void MenuRecent4_Click(object sender, System.EventArgs e)
		{
			StreamReader myFile;

			try
			{
				myFile=new StreamReader(MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3));
			}
			catch (FileNotFoundException)
			{
				MessageBox.Show("The file " + MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3) + " no longer exists.");
				MenuRecent4.Visible=false;
				FileHistoryCount=3;
				return;
			}
			catch
			{
				MessageBox.Show("Unable to access existing file.  It may be in a directory or drive that you do not have permission to access.", 
					"TextViewer1 Error");
				return;
			}
			TextBox1.Text=myFile.ReadToEnd();
			myFile.Close();
		}

		/// <summary>
		/// Shows the open dialog, loads the chosen file, pushes its path to the top of the recent
		/// list, then saves the list and the folder to the registry.
		/// </summary>
		private void MenuItem2_Click(object sender, System.EventArgs e)
		{
			// Invoke a dialog that allows the user to select a file
			openFileDialog1.CheckFileExists=true;
			openFileDialog1.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*" ;
			openFileDialog1.FilterIndex = 1 ;
			openFileDialog1.RestoreDirectory = true ;
			RegistryKey BaseKey;
			RegistryKey OurKey;
			StreamReader myFile;
			int ii;
			DialogResult Result;

			try
			{
				// ShowDialog can throw when the process may not show the dialog; this is reported
				// and nothing else changes.
				Result=openFileDialog1.ShowDialog();
			}
			catch
			{
				MessageBox.Show("The current security settings do not allow you to use File Explorer to select the file.", "TextViewer1 Error");
				return;
			}
			// If we have selected a file, open it and read it.
			if (Result == DialogResult.OK) 
			{
				try
				{
					// The history is only updated after the file has been read in full; a cancel
					// or a read failure returns first.
					myFile=new StreamReader(openFileDialog1.FileName);
					TextBox1.Text=myFile.ReadToEnd();
					myFile.Close();
				}
				catch
				{
					MessageBox.Show("You do not have permission to open file " + openFileDialog1.FileName, 
									"TextViewer1 Error");
					return;
				}
			}
			else
			{
				return;
			}

			// Each case copies from the bottom up, so every slot is read before it is overwritten.
			// Example: with 4 entries A, B, C, D and new file N, slot 4 gets C, 3 gets B, 2 gets
			// A, 1 gets N, so D drops out and the count stays 4. A path already in the list is not
			// searched for, so choosing it again adds a second entry.
			switch (FileHistoryCount)
			{
				// Adds the new file to the recent file list on the File menu

				case 0 :
					{
						MenuRecent1.Text="&1 " + openFileDialog1.FileName;
						MenuRecent1.Enabled=true;
						FileHistoryCount=1;
						break;
					}
				case 1:
					{
						MenuRecent2.Text="&2 " + MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3);
						MenuRecent1.Text="&1 " + openFileDialog1.FileName;
						MenuRecent1.Enabled=true;
						MenuRecent2.Visible=true;
						FileHistoryCount=2;
						break;
					}
				case 2:
					{
						MenuRecent3.Text="&3 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Text="&2 " + MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3);
						MenuRecent1.Text="&1 " + openFileDialog1.FileName;
						MenuRecent1.Enabled=true;
						MenuRecent3.Visible=true;
						FileHistoryCount=3;
						break;
					}
				case 3:
					{
						MenuRecent4.Text="&4 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Text="&3 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Text="&2 " + MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3);
						MenuRecent1.Text="&1 " + openFileDialog1.FileName;
						MenuRecent1.Enabled=true;
						MenuRecent4.Visible=true;
						FileHistoryCount=4;
						break;
					}
				case 4:
					{
						MenuRecent4.Text="&4 " + MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3);
						MenuRecent3.Text="&3 " + MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3);
						MenuRecent2.Text="&2 " + MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3);
						MenuRecent1.Text="&1 " + openFileDialog1.FileName;
						MenuRecent1.Enabled=true;
						break;
					}
			}

			// Registry operations.  Used to save list of recent files and starting directory.
			if (CanAccessRegistry)
			{

				// CreateSubKey opens the key or creates it on first use, so the next Load finds
				// both keys.
				BaseKey=Registry.CurrentUser;
				OurKey=BaseKey.CreateSubKey(@"SOFTWARE\Ralnorix\CASTest\TextViewer1");
				// LastDir becomes the chosen file's folder, which Load uses as the open dialog's
				// starting directory.
				OurKey.SetValue("LastDir",Path.GetDirectoryName(openFileDialog1.FileName));
				OurKey.Close();
				OurKey=BaseKey.CreateSubKey(@"SOFTWARE\Ralnorix\CASTest\TextViewer1\FileHistory");
				// Count is written as an int to match the cast in the Load handler; value names
				// "1" to Count follow in list order, each holding a path without its prefix.
				OurKey.SetValue("Count",FileHistoryCount);
				for (ii=0;ii<FileHistoryCount;ii++)
				{
					switch (ii)
					{
						case 0 :{
									OurKey.SetValue((ii+1).ToString(),MenuRecent1.Text.Substring(3,MenuRecent1.Text.Length-3));
									break;
								}
						case 1:{
									OurKey.SetValue((ii+1).ToString(),MenuRecent2.Text.Substring(3,MenuRecent2.Text.Length-3));
									break;
								}
						case 2 :{
									OurKey.SetValue((ii+1).ToString(),MenuRecent3.Text.Substring(3,MenuRecent3.Text.Length-3));
									break;
								}
						case 3:{
									OurKey.SetValue((ii+1).ToString(),MenuRecent4.Text.Substring(3,MenuRecent4.Text.Length-3));
									break;
								}
					}
				}
				OurKey.Close();
			}
		}

		private void MenuItem4_Click(object sender, System.EventArgs e)
		{
		
			// Click event for the exit option on the file menu.

			this.Close();
		}

		private void MenuItem6_Click(object sender, System.EventArgs e)
		{
			// Show the subform using a reference to the textbox on the main form

			Form2 f2=new Form2();
			// The subform receives a reference to TextBox1 itself, not a copy of its text.
			f2.MessageSource=TextBox1;
			f2.Show();
		}

		private void MenuItem7_Click(object sender, System.EventArgs e)
		{
			// Hit the Ralnorix website and get the data as a stream.
			// Wrap the stream in a streamreader and use this to read the data into the textbox.
			try
			{
				// Any failure to connect or read, including a denied permission, ends in the
				// single message below; the text box is only changed after the whole response has
				// been read.
				WebClient wc=new WebClient();
				Stream myStream=wc.OpenRead("http://www.ralnorix.example/testhttp.txt");
				StreamReader myStreamReader=new StreamReader(myStream);
				TextBox1.Text=myStreamReader.ReadToEnd();
				myStream.Close();
			}
			catch
			{
				MessageBox.Show("Unable to access website.  It may be unreachable or you may not have permission to access internet sites.", "TextViewer1 Error");
			}
		}

		private void MenuItem8_Click(object sender, System.EventArgs e)
		{
			// Display a save as dialog box and write out the file if the user approves
			SaveFileDialog saveFileDialog1=new SaveFileDialog();
			saveFileDialog1.Filter = "Text files (*.TXT)|*.txt|All files (*.*)|*.*" ;
			saveFileDialog1.FilterIndex = 1 ;
			saveFileDialog1.RestoreDirectory = true ;
			// Unlike the open dialog, this one always starts in the program's folder and does not
			// use LastDir.
			saveFileDialog1.InitialDirectory=Application.StartupPath;	// Starting directory


			if (saveFileDialog1.ShowDialog(this) == DialogResult.OK) 
			{
				StreamWriter myStream=new StreamWriter(saveFileDialog1.FileName);
				// Each line is written with WriteLine, so the file ends with a line break even
				// when the text did not; an empty box has upper bound -1, so nothing is written
				// and the file is left empty.
				for (int i=0;i<=TextBox1.Lines.GetUpperBound(0);i++)
				{
					myStream.WriteLine(TextBox1.Lines[i]);
				}
				myStream.Close();
			}

		}
	}
}

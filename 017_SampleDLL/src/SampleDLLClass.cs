using System;
using System.Collections;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace SampleDLL
{
	/// <summary>
	/// Sample DLL used for CAS Tester demos and testing.
	/// </summary>
	public class SampleDLLClass
	{
		public delegate void Class1EventEventHandler(int val);
		private event Class1EventEventHandler Class1EventEvent;
		private string internal_filename;
		/// <summary>
		/// Static, so every instance shares one counter and each constructor overwrites it for all
		/// instances.
		/// </summary>
		private static int m_internalValue;
		
		// Win32 API Call.
		[DllImport("Kernel32", CharSet=CharSet.Auto, SetLastError=true)]
		private static extern int GetTickCount();
		
		public event Class1EventEventHandler Class1Event
		{
			// Synchronized locks on this instance, so concurrent add and remove calls cannot lose
			// a handler.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				Class1EventEvent = (Class1EventEventHandler)System.Delegate.Combine(Class1EventEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				Class1EventEvent = (Class1EventEventHandler)System.Delegate.Remove(Class1EventEvent, value);
			}
		}
		public SampleDLLClass()
		{
			m_internalValue = 5;
		}

		public SampleDLLClass(int initialvalue)
		{
			m_internalValue = initialvalue;
		}

		public void Clear()
		{
			m_internalValue = 0;
		}

		public int GetInternalValue()
		{
			return m_internalValue;
		}

		public static void PubSharedSubClear()
		{
			m_internalValue = 0;
		}

		private static void PrivInternalIncrement()
		{
			// This function shouldn't be callable.
			m_internalValue = checked(m_internalValue + 16);
			return;
		}

		public void PubSmallInternalIncrement()
		{
			m_internalValue = checked(m_internalValue + 1);
			return;
		}

		public int PubRetInt()
		{
			return (4095);
		}

		public static int PubSharedRetInt()
		{
			return (15);
		}

		private int PrivRetInt()
		{
			// This Function shouldn't be Callable.
			return (8 + 128 * 17);
		}

		private static int PrivSharedRetInt()
		{
			// This function shouldn't be callable.
			return (8);
		}

		public void PubAddInternal(int valtoadd)
		{
			// checked makes an int overflow throw OverflowException instead of wrapping; the value
			// is then left unchanged.
			m_internalValue = checked(m_internalValue + valtoadd);
			return;
		}

		public int WrapSomeCalls()
		{
			// This function should be callable.
			Clear();
			PrivInternalIncrement();
			PubSmallInternalIncrement();
			m_internalValue = checked(m_internalValue + PubSharedRetInt());
			// Result is 0 + 16 + 1 + 15 + 4096 = 4128, and it becomes the new shared value.
			PubAddInternal(4096);
			return (GetInternalValue());
		}

		public void CallEvent(int val)
		{
			// With no subscribers the event is null and the call does nothing.
			if (Class1EventEvent != null)
			{
				Class1EventEvent(val);
			}
		}

		public int GetEnvironmentStringCount()
		{
			// This function should be callable.
			IDictionary dict;

			dict = Environment.GetEnvironmentVariables();
			IDictionaryEnumerator id = dict.GetEnumerator();

			return (dict.Count);
		}

		public string GetEnvironmentString(string envkey)
		{
			// This function should be callable.
			IDictionary dict;
			string retstr;

			dict = Environment.GetEnvironmentVariables();
			retstr = null;

			foreach (DictionaryEntry myEntry in dict)
			{
				// convert all stuff to lower strings.
				if (string.Compare(envkey.ToLower(), myEntry.Key.ToString().ToLower()) == 0)
				{
					retstr = myEntry.Value.ToString();
					break;
				}
			}
			
			return(retstr);
		}

		public bool ReadSpecifiedFile()
		{
			//filename is encapsulated in this class.
			byte[] ubresult;

			ubresult = new byte[2];
			FileStream fsrt = File.OpenRead(internal_filename);
			// Reads at most one byte into a two-byte buffer; true is returned even for an empty
			// file.
			int intnumread = fsrt.Read(ubresult, 0, 1);
			fsrt.Close();
			
			return (true);
		}

		public bool WriteSpecifiedFile()
		{
			//filename is encapsulated.
			byte[] ubresult;

			ubresult = new byte[2];
			// OpenWrite creates a missing file but does not truncate, so only the first byte is
			// replaced.
			FileStream fswrt = File.OpenWrite(internal_filename);
			ubresult[0] = 100;
			fswrt.Write(ubresult, 0, 1);//write byte
			fswrt.Close();
			return (true);

		}

		public long GetFileSize()
		{
			FileInfo fsinfo;

			fsinfo = new FileInfo(internal_filename);
			return (fsinfo.Length);
		}

		public string MyFileName
		{
			get
			{
				//filename is a private variable
				return internal_filename;
			}
			set
			{
				internal_filename = value;
			}
		}

		public string GetCASTesterRegistryVersion()
		{
			// Check for version of software installed in Registry.
			RegistryKey mykey;
			string strval;

			strval = null;
			mykey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Ralnorix, Inc.\\Ralnorix CAS/Tester", false);

			if (mykey != null)
			{
				// A key without the value gives null, as a missing key does.
				object version = mykey.GetValue("VS2003Version");
				if (version != null)
					strval = version.ToString();
				mykey.Close();
			}
			else
			{
				// Uhoh, doesn't exist.
			}
			return (strval);
		}

		public string GetLastEventLogMessage()
		{
			// This function should be callable.

			EventLog mysrc = new EventLog("Application", "."); //Machinename
			EventLogEntry myentry;

			// An empty log makes the index -1, which throws.
			myentry = mysrc.Entries[mysrc.Entries.Count - 1];
			return (myentry.Message);
		}

		public int UnManagedFunctionCall()
		{
			// The tick count is an int, so it turns negative after about 24.9 days of uptime and
			// wraps after about 49.7.
			return (GetTickCount());
		}
	}

}

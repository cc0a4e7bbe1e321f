/*
 * Holds process-wide static state for a program's localized messages, version strings, error
 * reporting, timeouts and application path. One shared SPICommon instance is created lazily from
 * this assembly's version details, and the message, assertion and timeout members read it. Message
 * lookups go through one lazily created ResourceManager that is guarded by a lock. When a lookup
 * fails, the message methods return an "Undefined Msg:" text rather than passing the exception on.
 * When the UI culture is not en-US, they also log the English text if logging is active.
 */
using System;
using System.Linq;
using System.Text;
using System.Resources;
using System.Reflection;

static class SPIMsgManager // NOTE: must remain global or namespace App
{  // SPIMsgManager32501

	/// <summary>
	/// Lazily creates the shared instance on first read. The version strings passed in come from
	/// SPI_ProductVersion and SPI_AssemblyFileVersion, whose error paths check m_cSPI rather than
	/// this property, so building the instance does not re-enter this getter.
	/// </summary>
	static internal SPICommonLib4.SPICommon cSPI
	{
		get
		{
			if (m_cSPI == null)
			{
				m_cSPI = new SPICommonLib4.SPICommon("SPI", default(SPICommonLib4.SPICommon.ProductIds), SPI_ProductVersion(), SPI_AssemblyFileVersion(), false, default(SPICommonLib4.SPICommon.SPIProgramIds));
			}
			return m_cSPI;
		}
		// Assigning null always clears the field, and the next read builds a fresh instance. A
		// non-null value is stored only while nothing is held. Replacing a held instance with a
		// different one is refused and logged with a stack trace, and assigning the same instance
		// does nothing.
		set
		{  // WARNING: cSPI is a global!  
			if (value != null && m_cSPI != null)
			{
				if ((object)value != (object)m_cSPI)
				{
					m_cSPI.cSPILog.InsertMsg(string.Format("Attempt to change instance of SPICommon from Instance={0} to {1} ignored. \n{2}",
							m_cSPI.InstanceId.ToString(), value.InstanceId.ToString(), SPICommonLib4.SPICommon.StackTrace(true, 1)), true, true);
				}
			}
			else
			{
				m_cSPI = value;
			}
		}
	}
	/// <summary>
	/// Lets error paths check for an instance without the getter's side effect of creating one.
	/// </summary>
	static internal bool IsSPICommonInitialized
	{
		get
		{
			return m_cSPI != null;
		}
	}

	static System.Resources.ResourceManager m_TextResourceMgr = null;
	static object m_LockTextResourceMgr = new object();

	/// <summary>
	/// Set inside the lock before SPI_Msg is called below, so that nested call gets the cached
	/// manager instead of recursing into creation again.
	/// </summary>
	static bool static_TextResourceMgr_MsgInit = false;// required because initialization of resource manager 
	/// <summary>
	/// Returns the cached manager, or builds one for this assembly's "FenleTia.SPIMsgManager"
	/// resources, which are resolved per UI culture when GetString runs.
	/// </summary>
	static internal ResourceManager TextResourceMgr(bool ForceInit = false)
	{ // SPIMsgManager32627

		lock (m_LockTextResourceMgr)
		{
			if (static_TextResourceMgr_MsgInit)
			{
				// ForceInit replaces the cached manager with a new one; the flag stays set, so later
				// calls return whatever is held at that point without locking again past the check.
				if (ForceInit)
				{
					m_TextResourceMgr = null;
				}
				else
				{
					return m_TextResourceMgr;
				}
			}
			static_TextResourceMgr_MsgInit = true;
			m_TextResourceMgr = new ResourceManager("FenleTia.SPIMsgManager", typeof(SPIMsgManager).Assembly); // SPIMsgManager.resx
		} // END lock

		// Runs outside the lock, and only on the first call or when ForceInit is set.
		SPI_Msg("xlxll");

		return m_TextResourceMgr;
	}

	static bool m_SPI_MsgEnabled = true;
	/// <summary>
	/// Once set false, for example by a MissingManifestResourceException below, it stays false
	/// until assigned true again. The getter only ever clears it, and none of the SPI_Msg overloads
	/// read it.
	/// </summary>
	static internal bool SPI_MsgEnabled
	{
		get
		{
			if (TextResourceMgr() == null)
			{
				m_SPI_MsgEnabled = false;
			}
			return m_SPI_MsgEnabled;
		}
		set
		{
			m_SPI_MsgEnabled = value;
		}
	}

	/// <summary>
	/// Reference culture: translated lookups also log the en-US text for the same key.
	/// </summary>
	static System.Globalization.CultureInfo m_EnglishCultureInfo = new System.Globalization.CultureInfo("en-US");
	/// <summary>
	/// Looks up Key in the current UI culture. A key with no entry returns "Undefined Msg: " plus
	/// the key, and no English line is logged for it.
	/// </summary>
	static internal string SPI_Msg(string Key)
	{ // SPIMsgManager32511
		string funcRet = null;
		try
		{
			funcRet = TextResourceMgr().GetString(Key);
			if (funcRet == null)
			{
				funcRet = "Undefined Msg: " + Key;
			}
			else
			{
				if (System.Globalization.CultureInfo.CurrentUICulture.Name != m_EnglishCultureInfo.Name)
				{
					if (m_cSPI != null)
					{
						if (m_cSPI.cSPILog.LogIsActive)
						{
							m_cSPI.cSPILog.InsertMsg("SPI_Msg " + Key + "=" + TextResourceMgr().GetString(Key, m_EnglishCultureInfo), true, true);
						} // END m_cSPI.cSPILog.LogIsActive
					} // END m_cSPI != null
				} // END Englsh
			} // END funcRet = null

			return funcRet;
		}
		catch (System.Resources.MissingManifestResourceException ex1)
		{ // This unfortunately happens sometimes.  
			// Checks the field rather than cSPI, so a failed lookup before setup does not create
			// an instance just to report it.
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex1, "", "");
			}
			SPI_MsgEnabled = false; // avoid further errors. We need more info to find out why the set of resource.dll is not found.
			return "Undefined Msg: " + Key;
		}
		catch (System.Exception ex)
		{
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex, "", "");
			}
			return "Undefined Msg: " + Key;
		}
	}
	/// <summary>
	/// Same as the key overload above, but for an explicit culture. The English line is logged when
	/// that culture, not the UI culture, differs from en-US.
	/// </summary>
	static internal string SPI_Msg(string Key, System.Globalization.CultureInfo CultureInfo)
	{ // SPIMsgManager32538
		string funcRet = null;
		try
		{
			funcRet = TextResourceMgr().GetString(Key, CultureInfo);
			if (funcRet == null)
			{
				funcRet = "Undefined Msg: " + Key;
			}
			else
			{
				if (CultureInfo.Name != m_EnglishCultureInfo.Name)
				{
					if (m_cSPI != null)
					{
						if (m_cSPI.cSPILog.LogIsActive)
						{
							m_cSPI.cSPILog.InsertMsg("SPI_Msg " + Key + "=" + TextResourceMgr().GetString(Key, m_EnglishCultureInfo), true, true);
						} // END m_cSPI.cSPILog.LogIsActive
					} // END m_cSPI != null
				} // END Englsh
			} // END funcRet = null

			return funcRet;
		}
		catch (System.Resources.MissingManifestResourceException ex1)
		{ // This unfortunately happens sometimes.  
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex1, "", "");
			}
			SPI_MsgEnabled = false; // avoid further errors. We need more info to find out why the set of resource.dll is not found.
			return "Undefined Msg: " + Key;
		}
		catch (System.Exception ex)
		{
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex, "", "");
			}
			return "Undefined Msg: " + Key;
		}
	}
	/// <summary>
	/// The number's decimal text is the resource key, so 12 looks up "12". The English copy is only
	/// built for non-en-US UI cultures, and the finally block logs it after every exit path,
	/// including the catches.
	/// </summary>
	static internal string SPI_Msg(int MsgNumber, params string[] Inserts)
	{ // SPIMsgManager32565
		string funcRet = null;
		string EnglishMsg = "";
		funcRet = "";
		try
		{
			funcRet = TextResourceMgr().GetString(MsgNumber.ToString());
			if (funcRet == null)
			{
				funcRet = "Undefined Msg: " + MsgNumber.ToString();
			}
			else
			{
				if (System.Globalization.CultureInfo.CurrentUICulture.Name != m_EnglishCultureInfo.Name)
				{
					EnglishMsg = "SPI_Msg " + MsgNumber.ToString() + "=" + TextResourceMgr().GetString(MsgNumber.ToString(), m_EnglishCultureInfo);
				}

			} // END funcRet = null

			// Inserts fill {n} placeholders when the text has a brace, and are otherwise appended.
			// For example, "Copied {0} of {1}" with "3","5" gives "Copied 3 of 5", and "Done" with
			// "a","b" gives "Done a, b". An undefined number behaves the same way: "Undefined Msg:
			// 7 a, b".
			if (Inserts.Length > 0)
			{
				if (funcRet.IndexOf('{') >= 0)
				{
					funcRet = string.Format(funcRet, Inserts); // useful when we also want the comma part 
					if(!string.IsNullOrEmpty(EnglishMsg))
					{
						EnglishMsg = string.Format(EnglishMsg, Inserts);
					}
				}
				else
				{
					funcRet = funcRet + " " + string.Join(", ", Inserts);
					if (!string.IsNullOrEmpty(EnglishMsg))
					{
						EnglishMsg = EnglishMsg + " " + string.Join(", ", Inserts);
					}
				}
			} // END if array has Inserts

			return funcRet;
		}
		catch (System.FormatException ex1)
		{ // We found that this throws an error when the {0} is not found. And the arran not being empty. 
			int arr = 0;
			string append = "";
			string temp = null;
			foreach (var aStr in Inserts)
			{
				temp = funcRet.Replace("{" + arr.ToString() + "}", aStr);
				if (temp == funcRet)
				{
					append = append + " " + temp;
				}
				else
				{
					funcRet = temp;
				}
				if (!string.IsNullOrEmpty(EnglishMsg))
				{
					temp = EnglishMsg.Replace("{" + arr.ToString() + "}", aStr);
					if (temp == EnglishMsg)
					{
						append = append + " " + temp;
					}
					else
					{
						EnglishMsg = temp;
					}
				}
				arr++;
			}
			funcRet += append;
			funcRet = funcRet + "\n" + ex1.Message;

			if (!string.IsNullOrEmpty(EnglishMsg))
			{
				EnglishMsg += append;
			}

			return funcRet;
		}
		catch (System.Resources.MissingManifestResourceException ex2)
		{ // This unfortunately happens sometimes.  
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex2, "", "");
			}
			SPI_MsgEnabled = false; // avoid further errors. We need more info to find out why the set of resource.dll is not found.
			return "Undefined Msg: " + MsgNumber.ToString();
		}
		catch (System.Exception ex)
		{
			if (IsSPICommonInitialized)
			{
				SPI_AssertErrAttach(ex, "", "");
			}
			return "Undefined Msg: " + MsgNumber.ToString();
		}
		finally
		{
			if(!string.IsNullOrEmpty(EnglishMsg)) 
			{
				if (m_cSPI != null)
				{
					if (m_cSPI.cSPILog.LogIsActive)
					{
						m_cSPI.cSPILog.InsertMsg(EnglishMsg, true, true);
					}
				}
			}
		}
	}

	/// <summary>
	/// Packs the first eight bytes of this assembly's public key token big-endian into a long. For
	/// example, bytes 01 02 03 04 05 06 07 08 give 0x0102030405060708. The token must have at least
	/// eight bytes. On a mismatch it throws, or returns false when RaiseError is false.
	/// </summary>
	static internal bool SPI_MsgToken(long Token, bool RaiseError = true)
	{ // SPIMsgManager32430
		byte[] PublicKeyToken;

		PublicKeyToken = Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken();
		long lngPKT = 0L;
		for (int i = 0; i <= 7; i++)
		{
			lngPKT = (lngPKT << 8) | PublicKeyToken[i];
		}

		if (lngPKT != Token)
		{
			if (RaiseError)
			{
				throw new System.ApplicationException("Assembly has invalid signature. ");
			}
			return false;
		}
		TrapSkipVerifications();
		return true;
	}
	static private void TrapSkipVerifications()
	{
	}
	/// <summary>
	/// Reads the product version of the calling assembly's file, while SPI_AssemblyFileVersion
	/// reads this assembly's. Both return an empty string on failure and report the error only if
	/// an instance already exists.
	/// </summary>
	static internal string SPI_ProductVersion()
	{ // SPIMsgManager32464
		string funcRet = null;
		try
		{
			System.Diagnostics.FileVersionInfo FileVersionInfo1;
			FileVersionInfo1 = System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetCallingAssembly().Location);
			funcRet = FileVersionInfo1.ProductVersion;
		}
		catch (System.Exception ex1)
		{
			if (m_cSPI != null)
			{
				m_cSPI.SPI_ErrAttach(0, "", ErrNumberUsed: true, ASP: false, Library: -1, AutoNext: false, EventSeverity: default(SPICommonLib4.SPICommon.EventSeverity), EventCategory: default(SPICommonLib4.SPICommon.EventCategory), Ex: ex1, Suffix: "");
			}
			funcRet = "";
		}

		return funcRet;
	} // END SPIProductVersion

	static internal string SPI_AssemblyFileVersion()
	{ // SPIMsgManager32476
		string funcRet = null;
		try
		{
			System.Diagnostics.FileVersionInfo FileVersionInfo1;
			FileVersionInfo1 = System.Diagnostics.FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
			funcRet = FileVersionInfo1.FileVersion;
		}
		catch (System.Exception ex1)
		{
			if (m_cSPI != null)
			{
				m_cSPI.SPI_ErrAttach(0, "", ErrNumberUsed: true, ASP: false, Library: -1, AutoNext: false, EventSeverity: default(SPICommonLib4.SPICommon.EventSeverity), EventCategory: default(SPICommonLib4.SPICommon.EventCategory), Ex: ex1, Suffix: "");
			}
			funcRet = "";
		}

		return funcRet;
	} // END SPI_AssemblyFileVersion

	/// <summary>
	/// Reports through cSPI, creating the instance if needed. Buffered log lines for all threads
	/// are flushed only when the recorded severity is Err or higher.
	/// </summary>
	static internal void SPI_AssertErrAttach(System.Exception Exception, string Desc = "", string Suffix = "")
	{ // SPIMsgManager32544
		SPICommonLib4.SPICommon.EventSeverity eventSeverity;
		cSPI.SPI_ErrAttach(0, Desc, ErrNumberUsed: true, ASP: false, Library: -1, AutoNext: false, EventSeverity: default(SPICommonLib4.SPICommon.EventSeverity), EventCategory: default(SPICommonLib4.SPICommon.EventCategory), Ex: Exception, Suffix: Suffix);
		eventSeverity = cSPI.SPI_ThreadException.EventSeverity;
		if (eventSeverity >= SPICommonLib4.SPICommon.EventSeverity.Err)
		{
			cSPI.cSPILog.FlushBufferedLinesAllThreads();
		}

	} // END SPI_AssertErrAttach

	/// <summary>
	/// Differs from SPI_AssertErrAttach only in its flush condition, which here is a non-zero error
	/// number on the thread's recorded exception.
	/// </summary>
	static internal void SPI_AssertNotify(System.Exception Exception, string Desc = "", string Suffix = "")
	{ // SPIMsgManager32552
		cSPI.SPI_ErrAttach(0, Desc, ErrNumberUsed: true, ASP: false, Library: -1, AutoNext: false, EventSeverity: default(SPICommonLib4.SPICommon.EventSeverity), EventCategory: default(SPICommonLib4.SPICommon.EventCategory), Ex: Exception, Suffix: Suffix);

		if (cSPI.SPI_ThreadException.ErrNumber != 0)
		{  // Flush
			cSPI.cSPILog.FlushBufferedLinesAllThreads();
		}
	} // END SPI_AssertNotify



	/// <summary>
	/// Zero ticks marks the value as not yet computed. Assigning zero makes the next read compute
	/// the default again.
	/// </summary>
	static TimeSpan m_DefaultTransactionTimeout = new System.TimeSpan(0);
	static internal System.TimeSpan DefaultTransactionTimeout
	{  // SPIMsgManager32558
		get
		{
			// The default is 120 seconds, or 30 minutes in debug mode. It reads m_cSPI directly,
			// so cSPI must already have been created.
			if (m_DefaultTransactionTimeout.Ticks == 0L)
			{
				m_DefaultTransactionTimeout = new System.TimeSpan(0, 0, 120);
				if (m_cSPI.DebugMode == true)
				{
					m_DefaultTransactionTimeout = new System.TimeSpan(0, 30, 0); // For debug mode, give it a long timeout
				}
			}
			return m_DefaultTransactionTimeout;
		}
		set
		{
			m_DefaultTransactionTimeout = value;
		}
	}  // END DefaultTransactionTimeout

	#region"AppPath"
	static private string static_AppPath_ComputedAppPath = null;
	static public string AppPath  // Sometimes used by clsConfigurationMaint
	{  // SPIMsgManager32560 
		get
		{
			return AppPath2(cSPI);
		}
	}
	/// <summary>
	/// The first non-empty result is cached for every later caller, whatever instance they pass. An
	/// empty result is recomputed on the next call.
	/// </summary>
	static public string AppPath2(SPICommonLib4.SPICommon clsSPI)
	{  // SPIMsgManager32609
		if (string.IsNullOrEmpty(static_AppPath_ComputedAppPath))
		{
			static_AppPath_ComputedAppPath = clsSPI.SPI_GetAppPath(true);
			// In debug mode, the path from SPI_GetAppPath is replaced by a fixed folder chosen by
			// the numeric product id. Ids not listed fall back to matching the current directory's
			// name.
			if (clsSPI.DebugMode)
			{
				switch ((int)clsSPI.SPI_ProductId)
				{
					case 23:
					case 30:
						static_AppPath_ComputedAppPath = "c:\\Vault\\SyncLockStatus\\NextRelease\\";
						break;
					case 24:
					case 28:
					case 31:
					case 32:
					case 33:
					case 35:
						static_AppPath_ComputedAppPath = "c:\\Vault\\SureSync 7\\NextRelease\\";
						break;
					case 38:
					case 41:
					case 42:
					case 43:
					case 44:
					case 46:
						static_AppPath_ComputedAppPath = "c:\\Vault\\SureSync 8\\Release\\";
						break;
					case 36:
					case 37:
					case 47:
						static_AppPath_ComputedAppPath = "c:\\Vault\\MFT\\Release\\";
						break;
					default:
						if (System.IO.Directory.GetCurrentDirectory().Contains("SureSync 8"))
						{
							static_AppPath_ComputedAppPath = "c:\\Vault\\SureSync 8\\Release\\";
						}
						else if (System.IO.Directory.GetCurrentDirectory().Contains("SureSync 7"))
						{
							static_AppPath_ComputedAppPath = "c:\\Vault\\SureSync 7\\NextRelease\\";
						}
						else
						{
							static_AppPath_ComputedAppPath = "c:\\Vault\\SureSync 6\\NextRelease\\";
						}
						break;
				}
			}
		}

		return static_AppPath_ComputedAppPath;
	} // AppPath2

	#endregion

	#region "Fields"
	static private SPICommonLib4.SPICommon m_cSPI = null;
	#endregion
}

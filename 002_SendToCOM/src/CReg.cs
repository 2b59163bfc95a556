/*
 * Reads and writes registry values through P/Invoke calls into CoreDLL.DLL, exposed as static
 * helpers in the nested UtilRegistry class. Every key name is resolved under one hive handle,
 * hkeyHive. Each value helper opens or creates the named key with RegCreateKeyEx into the shared
 * static hkeyCurrent, queries or sets one value, then closes that handle. The bool helpers route
 * through the int ones. RegSave flushes the hive. Because the handle lives in a static field,
 * calls made at the same time from different threads would all use the same field.
 */
using System;
using System.Text;
using System.Runtime.InteropServices; 

[module: DefaultCharSet(CharSet.Unicode)]

public class CReg
{
	#region Enumerations 

	/// <summary>
	/// Predefined root handles. Their values exceed int.MaxValue, so the underlying type is uint
	/// and any conversion to int needs an unchecked cast.
	/// </summary>
	private enum HKEY:uint
	{
		// -2147483648 
		HKEY_CLASSES_ROOT	= 0x80000000,		
		// -2147483647 
		HKEY_CURRENT_USER	= 0x80000001,		
		// -2147483646 
		HKEY_LOCAL_MACHINE = 0x80000002,		
		// -2147483645 
		HKEY_USERS = 0x80000003,		
		// 80000004
		HKEY_PERFORMANCE_DATA = 0x80000004,	
		// 80000050
		HKEY_PERFORMANCE_TEXT = 0x80000050,	
		// 80000060
		HKEY_PERFORMANCE_NLSTEXT = 0x80000060,
		// 80000005 
		HKEY_CURRENT_CONFIG = 0x80000005	
	};

	private enum REGDISP:int
	{
		//  1 Registry key created. 
		REG_CREATED_NEW_KEY = 1,			
		//  2 Registry key already existed. 
		REG_OPENED_EXISTING_KEY = 2			
	};

	/// <summary>
	/// Value types passed to RegQueryValueEx and RegSetValueEx. The helpers write REG_SZ or
	/// REG_DWORD and start each read with REG_NONE.
	/// </summary>
	private enum REGTYPE :int
	{
		REG_NONE = 0,						
		REG_SZ = 1,							
		REG_EXPAND_SZ = 2,					
		REG_BINARY = 3,						
		REG_DWORD = 4,						
		/// <summary>
		/// Shares the value 4 with REG_DWORD. C# allows duplicate enum values, so the two names
		/// compare equal.
		/// </summary>
		REG_DWORD_LITTLE_ENDIAN = 4,		
		REG_DWORD_BIG_ENDIAN = 5,			
		REG_LINK = 6,						
		REG_MULTI_SZ = 7,					
		REG_RESOURCE_LIST = 8				
	};

	#endregion Enumerations 


	#region PInvokes 

	/// <summary>
	/// With the module-level Unicode default, string parameters of these imports marshal as UTF-16,
	/// which matches the two-bytes-per-character counts computed in SetValue.
	/// </summary>
	[DllImport("CoreDLL.DLL")]
	static extern int RegCloseKey	(IntPtr hKey);

	[DllImport("CoreDLL.DLL")]
	static extern int RegOverridePredefKey	(IntPtr hKey,IntPtr hNewHKey);

	[DllImport("CoreDLL.DLL")]
	static extern int RegOpenUserClassesRoot	(IntPtr hToken,int dwOptions,int samDesired,IntPtr phkResult);

	[DllImport("CoreDLL.DLL")]
	static extern int RegOpenCurrentUser	(int samDesired,IntPtr phkResult);

	[DllImport("CoreDLL.DLL")]
	static extern int RegDisablePredefinedCache();

	[DllImport("CoreDLL.DLL")]
	static extern int RegConnectRegistry	(string lpMachineName,IntPtr hKey,IntPtr phkResult);

	[DllImport("CoreDLL.DLL")]
	static extern int RegCreateKey	(IntPtr hKey,string lpSubKey,IntPtr phkResult);

	/// <summary>
	/// Every value helper uses this as its open call. It opens the subkey or creates it when
	/// missing, so even a read of an absent key leaves an empty key behind. The handle comes back
	/// through the ref argument into hkeyCurrent.
	/// </summary>
	[DllImport("CoreDLL.DLL")]
	static extern int RegCreateKeyEx	(IntPtr hKey,string lpSubKey,int Reserved,string lpClass,int dwOptions,int samDesired,IntPtr lpSecurityAttributes,ref IntPtr phkResult,ref REGDISP lpdwDisposition);

	[DllImport("CoreDLL.DLL")]
	static extern int RegDeleteKey	(IntPtr hKey,string lpSubKey);

	[DllImport("CoreDLL.DLL")]
	static extern int RegDeleteValue	(IntPtr hKey,string lpValueName);

	[DllImport("CoreDLL.DLL")]
	static extern int RegEnumKey	(IntPtr hKey,int dwIndex,string lpName,int cbName);

	[DllImport("CoreDll.DLL")]
	static extern int RegEnumKeyEx	(IntPtr hKey,int dwIndex,string lpName,ref int lpcbName,int lpReserved,string lpClass,ref int lpcbClass,int lpftLastWriteTime);

	[DllImport("CoreDLL.DLL")]
	static extern int RegEnumValue	(IntPtr hKey,int dwIndex,string lpValueName,ref int lpcbValueName,ref int lpReserved,ref int lpType,ref byte lpData,ref int lpcbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegLoadKey	(IntPtr hKey,string lpSubKey,string lpFile);

	[DllImport("CoreDLL.DLL")]
	static extern int RegNotifyChangeKeyValue	(IntPtr hKey,int bWatchSubtree,int dwNotifyFilter,IntPtr hEvent,int fAsynchronus);

	[DllImport("CoreDLL.DLL")]
	static extern int RegOpenKey	(IntPtr hKey,string lpSubKey,IntPtr phkResult);

	[DllImport("CoreDll.DLL")]
	static extern int RegOpenKeyEx	(IntPtr hKey,string lpSubKey,int ulOptions,int samDesired,ref IntPtr phkResult);

	[DllImport("CoreDLL.DLL")]
	static extern int RegQueryValue	(IntPtr hKey,string lpSubKey,string lpValue,ref int lpcbValue);

	/// <summary>
	/// These overloads differ only in how the data buffer marshals: a raw pointer, a StringBuilder
	/// filled as text, or a ref int that the DWORD is written into directly.
	/// </summary>
	[DllImport("CoreDLL.DLL")]
	static extern int RegQueryValueEx	(IntPtr hKey,string lpValueName,int Res1,ref REGTYPE lpType,IntPtr iptrData,ref int lpcbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegQueryValueEx	(IntPtr hKey,string lpValueName,int Res1,ref REGTYPE lpType,StringBuilder strData,ref int lpcbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegQueryValueEx	(IntPtr hKey,string lpValueName,int Res1,ref REGTYPE lpType,ref int piData,ref int lpcbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegReplaceKey	(IntPtr hKey,string lpSubKey,string lpNewFile,string lpOldFile);

	[DllImport("CoreDLL.DLL")]
	static extern int RegRestoreKey	(IntPtr hKey,string lpFile,int dwFlags);

	[DllImport("CoreDLL.DLL")]
	static extern int RegSaveKey	(IntPtr hKey,string lpFile,IntPtr lpSecurityAttributes);

	[DllImport("CoreDLL.DLL")]
	static extern int RegSetValue	(IntPtr hKey,string lpSubKey,int dwType,string lpData,int cbData);

	/// <summary>
	/// The overloads pick the data form by argument type; the int and string ones are the ones the
	/// helpers call.
	/// </summary>
	[DllImport("CoreDLL.DLL")]
	static extern int RegSetValueEx	(IntPtr hKey,string lpValueName,int Res1,REGTYPE dwType,ref IntPtr lpData,int cbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegSetValueEx	(IntPtr hKey,string lpValueName,int Res1,REGTYPE dwType,ref int piData,int cbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegSetValueEx	(IntPtr hKey,string lpValueName,int Res1,REGTYPE dwType,string strData,int cbData);

	[DllImport("CoreDLL.DLL")]
	static extern int RegUnLoadKey	(IntPtr hKey,string lpSubKey);

	[DllImport("CoreDLL.DLL")]
	static extern int RegSaveKeyEx	(IntPtr hKey,string lpFile,IntPtr lpSecurityAttributes, int Flags);

	[DllImport("coredll.dll")]
	public static extern int RegFlushKey(IntPtr hKey);

	#endregion PInvokes 

	
	#region Registry Utility Class 
	/// <summary> 
	/// Functions dealing with registry 
	/// </summary> 

	public class UtilRegistry
	{
		/// <summary>
		/// Root that every helper resolves key names against. The default is local machine, and
		/// because the field is public, reassigning it redirects all later calls. The unchecked
		/// cast keeps the bit pattern of the uint constant.
		/// </summary>
		public static IntPtr hkeyHive = new IntPtr(unchecked((int)HKEY.HKEY_LOCAL_MACHINE));
		/// <summary>
		/// Shared by every helper. Each call opens a key into it; the reads close it on every
		/// path after the open, the writes only on the path that returns true.
		/// </summary>
		static IntPtr hkeyCurrent;
		/// <summary>
		/// Receives from each RegCreateKeyEx call whether the key was created or already existed.
		/// </summary>
		static REGDISP regdispResult;

		/// <summary>
		/// RegFlushKey's result is not examined, so this returns true in every case.
		/// </summary>
		public static bool RegSave()
		{
			RegFlushKey(hkeyHive);
			return true;
		}

		/// <summary>
		/// The name is taken relative to hkeyHive and no handle is opened; any nonzero status
		/// becomes false.
		/// </summary>
		public static bool DeleteKey(string strKeyName)
		{
			int lngResult = RegDeleteKey(hkeyHive, strKeyName);
			if (lngResult != 0)
			{
				return false;
			}
			return true;
		}

		public static bool GetValue(string strKeyName, string strValueName, 
			ref string strValue)
		{
			int lngResult;
			// Sets both the StringBuilder capacity and the initial size handed to the query.
			int lngTemp = 255;

			lngResult = RegCreateKeyEx(hkeyHive, strKeyName, 0, string.Empty, 0, 0, 
				IntPtr.Zero, ref hkeyCurrent, ref regdispResult);
			if (lngResult != 0)
			{
				return false;
			}
			StringBuilder strData = new StringBuilder(lngTemp);
			// Passed in as the buffer size and updated by the call to the size actually written.
			int strSize = lngTemp;

			REGTYPE RegType = REGTYPE.REG_NONE;
			lngResult = RegQueryValueEx(hkeyCurrent, strValueName, 0, ref RegType, strData, ref strSize);
			if (lngResult != 0)
			{
				// Closes the key on a failed query so the open handle does not outlive the call.
				RegCloseKey(hkeyCurrent);
				return false;
			}
			lngResult = RegCloseKey(hkeyCurrent);
			if (lngResult != 0)
			{
				return false;
			}

			strValue = strData.ToString();

			return true;
		}
		public static bool GetValue(string strKeyName, string strValueName, ref int intValue)
		{
			int lngResult;
			int lngTemp;

			lngResult = RegCreateKeyEx(hkeyHive, strKeyName, 0, string.Empty, 0, 0, 
				IntPtr.Zero, ref hkeyCurrent, ref regdispResult);
			if (lngResult != 0)
			{
				return false;
			}
			// Size of an int is 4, which tells the query the destination holds four bytes.
			lngTemp = Marshal.SizeOf(intValue); // Get size of int

			REGTYPE RegType = REGTYPE.REG_NONE;
			// The DWORD lands straight in the caller's intValue through the ref. The returned type
			// in RegType is not compared with REG_DWORD.
			lngResult = RegQueryValueEx(hkeyCurrent, strValueName, 0, ref RegType, ref intValue, ref lngTemp);
			if (lngResult != 0)
			{
				RegCloseKey(hkeyCurrent);
				return false;
			}
			lngResult = RegCloseKey(hkeyCurrent);
			if (lngResult != 0)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Reads the value as an int and, only when that succeeds, converts it. On failure the
		/// caller's boolValue keeps its earlier value.
		/// </summary>
		public static bool GetValue(string strKeyName, string strValueName, ref bool boolValue)
		{
			int intValue = 0;
			bool boolResult = false;

			boolResult = GetValue(strKeyName, strValueName, ref intValue);

			if (boolResult)
			{
				// Any nonzero value gives true; for example, a stored 2 becomes true and 0 becomes
				// false.
				boolValue = Convert.ToBoolean(intValue);
			}
			return boolResult;
		}
		public static bool SetValue(string strKeyName, string strValueName, string strValue)
		{
			int lngResult;

			lngResult = RegCreateKeyEx(hkeyHive, strKeyName, 0, string.Empty, 0, 0, 
				IntPtr.Zero, ref hkeyCurrent, ref regdispResult);
			if (lngResult != 0)
			{
				return false;
			}
			// Byte count is two per UTF-16 character, terminator included. For example, "12" passes 6.
			lngResult = RegSetValueEx(hkeyCurrent, strValueName, 0, REGTYPE.REG_SZ, strValue, 
				(strValue.Length+1)*2);
			if (lngResult != 0)
			{
				return false;
			}
			lngResult = RegCloseKey(hkeyCurrent);
			if (lngResult != 0)
			{
				return false;
			}
			return true;
		}

		public static bool SetValue(string strKeyName, string strValueName, int intValue)
		{
			int lngResult;

			lngResult = RegCreateKeyEx(hkeyHive, strKeyName, 0, string.Empty, 0, 0, 
				IntPtr.Zero, ref hkeyCurrent, ref regdispResult);
			if (lngResult != 0)
			{
				return false;
			}
			// Writes a four-byte DWORD taken from intValue.
			lngResult = RegSetValueEx(hkeyCurrent, strValueName, 0, REGTYPE.REG_DWORD, 
				ref intValue, Marshal.SizeOf(intValue));
			if (lngResult != 0)
			{
				return false;
			}

			lngResult = RegCloseKey(hkeyCurrent);
			if (lngResult != 0)
			{
				return false;
			}
			return true;

		}
		public static bool SetValue(string strKeyName, string strValueName, bool boolValue)
		{
			// Convert.ToInt16 yields 1 or 0. The short widens implicitly to int, so the int
			// overload stores it as a REG_DWORD.
			return SetValue(strKeyName, strValueName, Convert.ToInt16(boolValue));
		}

	}
	#endregion Registry Utility Class 
}

using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Security.Permissions;

namespace nsoftware.Sys.Internal.Private
{
	#region RASENTRY

	/// <summary>
	/// A RASENTRY phonebook entry kept as raw memory at computed offsets. Only the fields with
	/// accessors are exposed, and fields past structSize belong to newer layouts than the one
	/// selected.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASENTRY:RasBase
	{
		#region Size of RASENTRY struct to pass to NativeMethod functions

		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.

		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
		
		// Offset of the DWORD(4 byte) dwfOptions member in the struct.
		public static int posOptions = posSize + DWORD;
		
		// Offset of the DWORD(4 byte) dwCountryID member in the struct.
		public static int posCountryID = posOptions + DWORD;
		
		// Offset of the DWORD(4 byte) dwCountryCode member in the struct.
		public static int posCountryCode = posCountryID + DWORD;
		
		// Offset of the TCHAR(1 byte) szAreaCode[RAS_MaxAreaCode + 1] member in the struct.
		public static int posAreaCode = posCountryCode + DWORD;
		
		// Offset of the TCHAR(1 byte) szLocalPhoneNumber[RAS_MaxPhoneNumber + 1] member in the struct.
		public static int posLocalPhoneNumber = posAreaCode + RAS_MaxAreaCode + TERM;
		
		// Offset of the DWORD(4 byte) dwAlternateOffset member in the struct.
		public static int posAlternateOffset = posLocalPhoneNumber + RAS_MaxPhoneNumber + TERM;
		
		// Offset of the RASIPADDR(4 byte byte) ipaddr member in the struct.
		public static int posIpaddr = posAlternateOffset + DWORD;
		
		// Offset of the RASIPADDR(4 byte byte) ipaddrDns member in the struct.
		public static int posIpaddrDns = posIpaddr + Marshal.SizeOf(typeof(RASIPADDR));
		
		// Offset of the RASIPADDR(4 byte byte) ipaddrDnsAlt member in the struct.
		public static int posIpaddrDnsAlt = posIpaddrDns + Marshal.SizeOf(typeof(RASIPADDR));
		
		// Offset of the RASIPADDR(4 byte byte) ipaddrWins member in the struct.
		public static int posIpaddrWins = posIpaddrDnsAlt + Marshal.SizeOf(typeof(RASIPADDR));
		
		// Offset of the RASIPADDR(4 byte byte) ipaddrWinsAlt member in the struct.
		public static int posIpaddrWinsAlt = posIpaddrWins + Marshal.SizeOf(typeof(RASIPADDR));
		
		// Offset of the DWORD(4 byte) dwFrameSize member in the struct.
		public static int posFrameSize = posIpaddrWinsAlt + Marshal.SizeOf(typeof(RASIPADDR));

		// Offset of the DWORD(4 byte) dwfNetProtocols member in the struct.
		public static int posNetProtocols = posFrameSize + DWORD;
		
		// Offset of the DWORD(4 byte) dwFramingProtocol member in the struct.
		public static int posFramingProtocols = posNetProtocols + DWORD;
		
		// Offset of the TCHAR(1 byte) szScript[RAS_MaxPath + 1] member in the struct.
		public static int posScript = posFramingProtocols + DWORD;
		
		// Offset of the TCHAR(1 byte) szAutodialDll[RAS_MaxPath + 1] member in the struct.
		public static int posAutodialDll = posScript + RAS_MaxPath;
		
		// Offset of the TCHAR(1 byte) szAutodialFunc[RAS_MaxPath + 1] member in the struct.
		public static int posAutodialFunc = posAutodialDll + RAS_MaxPath;
		
		// Offset of the TCHAR(1 byte) szDeviceType[RAS_MaxDeviceType + 1] member in the struct.
		public static int posDeviceType = posAutodialFunc + RAS_MaxPath;
		
		// Offset of the TCHAR(1 byte) szDeviceName[RAS_MaxDeviceName + 1] member in the struct.
		public static int posDeviceName = posDeviceType + RAS_MaxDeviceType + TERM;
		
		// Offset of the TCHAR(1 byte) szX25PadType[RAS_MaxPadType + 1] member in the struct.
		public static int posX25PadType = posDeviceName + RAS_MaxDeviceName + TERM;
		
		// Offset of the TCHAR(1 byte) szX25Address[RAS_MaxX25Address + 1] member in the struct.
		public static int posX25Address = posX25PadType + RAS_MaxPadType + TERM;
		
		// Offset of the TCHAR(1 byte) szX25Facilities[RAS_MaxFacilities + 1] member in the struct.
		public static int posX25Facilities = posX25Address + RAS_MaxX25Address + TERM;
		
		// Offset of the TCHAR(1 byte) szX25UserData[RAS_MaxUserData + 1] member in the struct.
		public static int posX25UserData = posX25Facilities + RAS_MaxFacilities + TERM;
		
		// Offset of the DWORD(4 byte) dwChannels member in the struct.
		public static int posChannels = posX25UserData + RAS_MaxUserData + TERM;
		
		// Offset of the DWORD(4 byte) dwReserved1 member in the struct.
		public static int posReserved1 = posChannels + DWORD;

		// Offset of the DWORD(4 byte) dwReserved2 member in the struct.
		public static int posReserved2 = posReserved1 + DWORD;
		
		// Offset of the DWORD(4 byte) dwSubEntries member in the struct.
		// Only available on 5.1 and higher(W2K or higher).
		public static int posSubEntries = posReserved2 + DWORD;

		// Offset of the DWORD(4 byte) dwDialMode member in the struct.
		// Only available on XP and higher.
		public static int posDialMode = posSubEntries + DWORD;
		
		// Offset of the DWORD(4 byte) dwDialExtraPercent member in the struct.
		// Only available on XP and higher.
		public static int posDialExtraPercent = posDialMode + DWORD;
		
		// Offset of the DWORD(4 byte) dwDialExtraSampleSeconds member in the struct.
		// Only available on XP and higher.
		public static int posDialExtraSampleSeconds = posDialExtraPercent + DWORD;
		
		// Offset of the DWORD(4 byte) dwHangUpExtraPercent member in the struct.
		// Only available on XP and higher.
		public static int posHangUpExtraPercent = posDialExtraSampleSeconds + DWORD;

		// Offset of the DWORD(4 byte) dwHangUpExtraSampleSeconds member in the struct.
		// Only available on XP and higher.
		public static int posHangUpExtraSampleSeconds = posHangUpExtraPercent + DWORD;

		// Offset of the DWORD(4 byte) dwIdleDisconnectSeconds member in the struct.
		// Only available on XP and higher.
		public static int posIdleDisconnectSeconds = posHangUpExtraSampleSeconds + DWORD;
		
		// Offset of the DWORD(4 byte) dwType member in the struct.
		// Only available on NT4 and higher.
		public static int posType = posIdleDisconnectSeconds + DWORD;

		// Offset of the DWORD(4 byte) dwEncryptionType member in the struct.
		// Only available on XP and higher.
		public static int posEncryptionType = posType + DWORD;

		// Offset of the DWORD(4 byte) dwCustomAuthKey member in the struct.
		// Only available on XP and higher.
		public static int posCustomAuthKey = posEncryptionType + DWORD;

		// Offset of the GUID(16 or 4 byte) GuidId member in the struct.
		// Only available on XP and higher.
		public static int posGuidId = posCustomAuthKey + DWORD;
		
		// Offset of the TCHAR(1 byte) szCustomDialDll[RAS_MaxPath + 1] member in the struct.
		// Only available on XP and higher.
		public static int posCustomDialDll = posGuidId + 16;
		
		// Offset of the DWORD(4 byte) dwVpnStrategy member in the struct.
		// Only available on XP and higher.
		public static int posVpnStrategy = posCustomDialDll + RAS_MaxPath;

		// Offset of the DWORD(4 byte) dwfOptions2 member in the struct.
		// The posOptions2 offset is equal to the size of the struct because if is the next member after posVpnStrategy in struct
		// Only available on Vista and higher.
		public static int posOptions2 = posVpnStrategy + DWORD;
		
		// Offset of the DWORD(4 byte) dwfOptions3 member in the struct.
		// Only available on Vista and higher.
		public static int posOptions3 = posOptions2 + DWORD;

		// Offset of the TCHAR(1 byte) szDnsSuffix[RAS_MaxDnsSuffix + 1] member in the struct.
		// Only available on Vista and higher.
		public static int posDnsSuffix = posOptions3 + DWORD;
		
		// Offset of the DWORD(4 byte) dwTcpWindowSize member in the struct.
		// Only available on Vista and higher.
		public static int posTcpWindowSize = posDnsSuffix + RAS_MaxDnsSuffix;
		
		// Offset of the TCHAR(1 byte) szPrerequisitePbk[RAS_MaxPath + 1] member in the struct.
		// Only available on Vista and higher.
		public static int posPrerequisitePbk = posTcpWindowSize + DWORD;
		
		// Offset of the TCHAR(1 byte) szPrerequisiteEntry[RAS_MaxEntryName + 1] member in the struct.
		// Only available on Vista and higher.
		public static int posPrerequisiteEntry = posPrerequisitePbk + RAS_MaxPath;
		
		// Offset of the DWORD(4 byte) dwRedialCount member in the struct.
		// Only available on Vista and higher.
		public static int posRedialCount = posPrerequisiteEntry + RAS_MaxEntryName + TERM;

		// Offset of the DWORD(4 byte) dwRedialPause member in the struct.
		// Only available on Vista and higher.
		public static int posRedialPause = posRedialCount + DWORD;

		// Offset of the RASIPV6ADDR(16 byte) ipv6addrDns member in the struct.
		// Only available on Vista and higher.
		// The posIPv6AddrDns offset is equal to the size of the struct because if is the next member after posRedialPause in struct
		public static int posIPv6AddrDns = posRedialPause + DWORD;

		// Offset of the RASIPV6ADDR(16 byte) ipv6addrDnsAlt member in the struct.
		// Only available on Vista and higher.
		public static int posIPv6AddrDnsAlt = posIPv6AddrDns + 16;

		// Offset of the DWORD(4 byte) dwIPv4InterfaceMetric member in the struct.
		// Only available on Vista and higher.
		public static int posIPv4InterfaceMetric = posIPv6AddrDnsAlt + 16;

		// Offset of the DWORD(4 byte) dwIPv6InterfaceMetric member in the struct.
		// Only available on Vista and higher.
		public static int posIPv6InterfaceMetric = posIPv4InterfaceMetric + DWORD;

		// Total Sizes

		/// <summary>Win9x/NT4/W2K or later Total Size of RASENTRY struct</summary>
		public static int sizeWin400 = posReserved2 + DWORD;

		/// <summary>
		/// Set only in the static constructor; until that has run it holds zero.
		/// </summary>
		public static int sizeWin401;

		/// <summary>Windows 2000 struct size</summary>
		public static int sizeWin500 = posVpnStrategy + DWORD;

		/// <summary>
		/// Set only in the static constructor; until that has run it holds zero.
		/// </summary>
		public static int sizeWin501;

		/// <summary>Windows Vista or later struct size.  Windows NT 5.0 and earlier do not support this size</summary>
		public static int sizeWin600 = posIPv6InterfaceMetric + DWORD;

		/// <summary>
		/// Every instance reports the single size picked at type load for this OS, so blocks built
		/// in one process all share one layout.
		/// </summary>
		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}

		/// <summary>
		/// This is the size every instance passes to native calls. It starts at the smallest block
		/// and is replaced in the static constructor according to the running OS version.
		/// </summary>
		public static int structSize = sizeWin400;
		#endregion

		#region Constructors

		/// <summary>
		/// Static offsets are initialised in declaration order first, and then this constructor
		/// runs. Its assignments, made in sequence, are the values that take effect, and structSize
		/// is chosen from osVersion only after every offset is fixed.
		/// </summary>
		static RASENTRY()
		{
			// Recomputed here so the Win95-era extension fields start exactly where the base block
			// ends; each later group is chained off the previous group's end, so the groups must
			// be assigned in this order.
			sizeWin400 = posReserved2 + DWORD;
			// dwSubEntries begins at sizeWin400, so sizeWin400 must be settled before any later
			// offset is derived from it.
			posSubEntries = sizeWin400;
			posDialMode = posSubEntries + DWORD;
			posDialExtraPercent = posDialMode + DWORD;
			posDialExtraSampleSeconds = posDialExtraPercent + DWORD;
			posHangUpExtraPercent = posDialExtraSampleSeconds + DWORD;
			posHangUpExtraSampleSeconds = posHangUpExtraPercent + DWORD;
			posIdleDisconnectSeconds = posHangUpExtraSampleSeconds + DWORD;

			// sizeWin401 marks where the next group starts; posType and everything after it are
			// laid out from this value.
			sizeWin401 = posIdleDisconnectSeconds + DWORD;
			posType = sizeWin401;
			posEncryptionType = posType + DWORD;
			posCustomAuthKey = posEncryptionType + DWORD;
			posGuidId = posCustomAuthKey + DWORD;
			posCustomDialDll = posGuidId + 16;
			posVpnStrategy = posCustomDialDll + RAS_MaxPath;
			
			// sizeWin500 is recomputed from posVpnStrategy as set in this constructor, and the
			// Vista-era fields that follow are placed from it.
			sizeWin500 = posVpnStrategy + DWORD;
			posOptions2 = sizeWin500;
			posOptions3 = posOptions2 + DWORD;
			posDnsSuffix = posOptions3 + DWORD;
			posTcpWindowSize = posDnsSuffix + RAS_MaxDnsSuffix;
			posPrerequisitePbk = posTcpWindowSize + DWORD;
			posPrerequisiteEntry = posPrerequisitePbk + RAS_MaxPath;
			posRedialCount = posPrerequisiteEntry + RAS_MaxEntryName + TERM;
			posRedialPause = posRedialCount + DWORD;

			// sizeWin501 and a sizeWin600 are equal due to a union in the struct.  We will leave them pointing to sizeWin501.
			sizeWin501 = posRedialPause + DWORD;
			// The IPv6 DNS and interface-metric fields are laid out after sizeWin501, yet
			// sizeWin600 below is set equal to sizeWin501, so a Vista-sized block does not reach
			// these offsets.
			posIPv6AddrDns = sizeWin501;
			posIPv6AddrDnsAlt = posIPv6AddrDns + 16;
			posIPv4InterfaceMetric = posIPv6AddrDnsAlt + 16;
			posIPv6InterfaceMetric = posIPv4InterfaceMetric + DWORD;
			
			// sizeWin501 and a sizeWin600 are equal due to a union in the struct.  We will leave them pointing to sizeWin501.
			sizeWin600 = sizeWin501;

			// initialize structSize to its smallest value
			structSize = sizeWin400;
			
			// If it's Vista or higher, lets use that version of the struct.  Else, continue on to check lower versions.
			if(osVersion.Major >= 6)
				structSize = sizeWin600;
			else if(osVersion.Major >= 5)
			{
				// On major version 5, minor 0 selects the shorter sizeWin500 block; any other
				// minor value selects sizeWin501.
				if(osVersion.Minor == 0)
					structSize = sizeWin500;
				else
					structSize = sizeWin501;
			}
			else if(osVersion.Major >= 4)
			{
				// On major version 4, minor 0 selects sizeWin400; any other minor value selects
				// the larger sizeWin401 block.
				if(osVersion.Minor == 0)
					structSize = sizeWin400;
				else
					structSize = sizeWin401;
			}
		}

		public RASENTRY():base()
		{
		}
	
		#endregion

		#region Accessors
		public int dwfOptions
		{
			// The offset is fixed, but the field lies within every supported size because it is
			// part of the base block.
			get{return ReadInt32(posOptions);}
			set{WriteInt32(posOptions,value);}
		}

		public int dwCountryCode
		{
			get{return ReadInt32(posCountryCode);}
			set{WriteInt32(posCountryCode,value);}
		}

		public string szLocalPhoneNumber
		{
			// Strings are read and written with the field's maximum length, not its full buffer
			// length, which leaves room for the terminator counted in the offsets above.
			get{return ReadCString(posLocalPhoneNumber,RAS_MaxPhoneNumber);}
			set{WriteCString(posLocalPhoneNumber,value,RAS_MaxPhoneNumber);}
		}
		
		public int ipaddr
		{
			get{return ReadInt32(posIpaddr);}
			set{WriteInt32(posIpaddr,value);}
		}

		public int ipaddrDns
		{
			get{return ReadInt32(posIpaddrDns);}
			set{WriteInt32(posIpaddrDns,value);}
		}
	
		public int ipaddrWins
		{
			get{return ReadInt32(posIpaddrWins);}
			set{WriteInt32(posIpaddrWins,value);}
		}

		public int dwfNetProtocols
		{
			get{return ReadInt32(posNetProtocols);}
			set{WriteInt32(posNetProtocols,value);}
		}

		public int dwFramingProtocol
		{
			get{return ReadInt32(posFramingProtocols);}
			set{WriteInt32(posFramingProtocols,value);}
		}

		public string szDeviceType
		{
			get{return ReadCString(posDeviceType,RAS_MaxDeviceType);}
			set{WriteCString(posDeviceType,value,RAS_MaxDeviceType);}
		}

		public string szDeviceName
		{
			get{return ReadCString(posDeviceName,RAS_MaxDeviceName);}
			set{WriteCString(posDeviceName,value,RAS_MaxDeviceName);}
		}

		public int dwType
		{
			// posType lies beyond sizeWin400, so the field only falls inside the block when
			// structSize is sizeWin401 or larger.
			get{return ReadInt32(posType);}
			set{WriteInt32(posType,value);}
		}

		#endregion
	}

	#endregion

	#region RASAUTODIALENTRY
	
	/// <summary>
	/// An autodial entry block of fixed size that does not depend on the OS version.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASAUTODIALENTRY:RasBase
	{
		#region Size of RASAUTODIALENTRY struct to pass to NativeMethod functions
		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
	
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
	
		// Offset of the DWORD(4 byte) dwFlags member in the struct.
		public static int posFlags = posSize + DWORD;

		// Offset of the DWORD(4 byte) dwDialingLoc member in the struct.
		public static int posDialingLoc = posFlags + DWORD;
	
		// Offset of the TCHAR(1 byte) szEntry[RAS_MaxEntryName + 1] member in the struct.
		public static int posEntry= posDialingLoc + DWORD;
	
		// Total Size of RASAUTODIALENTRY struct
		public static int structSize = posEntry + RAS_MaxEntryName + TERM;

		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		#endregion
	
		#region Constructors
		
		public RASAUTODIALENTRY():base()
		{
		}
	
		#endregion
	
		#region Accessors
		public int dwFlags
		{
			get{return ReadInt32(posFlags);}
			set{WriteInt32(posFlags,value);}
		}

		public int dwDialingLocation
		{
			get{return ReadInt32(posDialingLoc);}
			set{WriteInt32(posDialingLoc,value);}
		}

		public string szEntry
		{
			// The read takes the whole field; the write, like the other wrappers, passes the bare
			// maximum length, so the terminator lands in the TERM slot.
			get{return ReadCString(posEntry,RAS_MaxEntryName+TERM);}
			set{WriteCString(posEntry,value,RAS_MaxEntryName);}
		}
	
		#endregion
	}

	#endregion
    
	#region RASENTRYNAME

	/// <summary>
	/// An entry-name block of fixed size, holding a DWORD size followed by one name buffer.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASENTRYNAME:RasBase
	{
		#region Size of RASENTRYNAME struct to pass to NativeMethod functions
	
		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
	
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
	
		// Offset of the TCHAR(1 byte) szEntryName[RAS_MaxEntryName + 1] member in the struct.
		public static int posEntryName= posSize + DWORD;
	
		// Total Size of RASENTRYNAME struct
		public static int structSize = posEntryName + RAS_MaxEntryName + TERM; 
	
		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		#endregion

		#region Constructors
		
		public RASENTRYNAME():base()
		{
		}
	
		#endregion

		#region Accessors
        
		public string szEntryName
		{
			get{return ReadCString(posEntryName,RAS_MaxEntryName);}
			set{WriteCString(posEntryName,value,RAS_MaxEntryName);}
		}

		#endregion
	}

	#endregion

	#region RASCREDENTIALS

	/// <summary>
	/// A credential block: the size, a mask, and then the user-name, password and domain buffers,
	/// each followed by a terminator.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASCREDENTIALS:RasBase
	{
		#region Size of RASCREDENTIALS struct to pass to NativeMethod functions
		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
	
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
		
		// Offset of the DWORD(4 byte) dwMask member in the struct.
		public static int posMask = posSize + DWORD;
	
		// Offset of the TCHAR(1 byte) szUserName[UNLEN + 1] member in the struct.
		public static int posUserName = posMask + DWORD;
	
		// Offset of the TCHAR(1 byte) szPassword[PWLEN + 1] member in the struct.
		public static int posPassword = posUserName + UNLEN + TERM;
	
		// Offset of the TCHAR(1 byte) szDomain[DNLEN + 1] member in the struct
		public static int posDomain = posPassword + PWLEN + TERM;
	
		// Total Size of RASCREDENTIALS struct
		public static int structSize = posDomain + DNLEN + TERM;

		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		#endregion
	
		#region Constructors
		
		public RASCREDENTIALS():base()
		{
		}
	
		#endregion
	
		#region Accessors

		public string szUserName
		{
			// The limit is UNLEN, so the terminator fits inside the UNLEN + TERM bytes reserved
			// for the buffer.
			get{return ReadCString(posUserName,UNLEN);}
			set{WriteCString(posUserName,value,UNLEN);}
		}
        
		public string szPassword
		{
			get{return ReadCString(posPassword,PWLEN);}
			set{WriteCString(posPassword,value,PWLEN);}
		}
        
		public string szDomain
		{
			get{return ReadCString(posDomain,DNLEN);}
			set{WriteCString(posDomain,value,DNLEN);}
		}
        
		public int dwMask
		{
			// The mask is stored as a plain int; its bit meanings are not interpreted here.
			get{return ReadInt32(posMask);}
			set{WriteInt32(posMask,value);}
		}
        
		#endregion
	}

	#endregion

	#region RASCONN

	/// <summary>
	/// An active-connection block. Its size depends on IntPtr.Size, so it differs between 32-bit
	/// and 64-bit processes.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASCONN:RasBase
	{
		#region Size of RASCONN struct to pass to NativeMethod functions

		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
	
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
		
		// Offset of the HRASCONN(8 byte on x64 and 4 byte on others) hrasConn member in the struct.
		public static int posConn = posSize + IntPtr.Size;
		
		// Offset of the TCHAR(1 byte) szEntryName[RAS_MaxEntryName + 1] member in the struct.
		public static int posEntryName = posConn + IntPtr.Size;
		
		// Offset of the TCHAR(1 byte) szDeviceType[RAS_MaxDeviceType + 1] member in the struct.
		public static int posDeviceType = posEntryName + RAS_MaxEntryName + TERM;
		
		// Offset of the TCHAR(1 byte) szDeviceName[RAS_MaxDeviceName + 1] member in the struct.
		public static int posDeviceName = posDeviceType + RAS_MaxDeviceType + TERM;
		
		// Offset of the TCHAR(1 byte) szPhonebook[RAS_MaxPath + 1] member in the struct.
		public static int posPhonebook = posDeviceName + RAS_MaxDeviceName + TERM;
		
		// Offset of the DWORD(4 byte) dwSubEntry member in the struct.
		public static int posSubEntry = posPhonebook + RAS_MaxPath;
		
		// Offset of the GUID(16 byte) GuidEntry member in the struct.
		public static int posGUIDEntry = posSubEntry + DWORD;
		
		// Total Size of RASCONN struct
		public static int structSize = posGUIDEntry + Marshal.SizeOf(typeof(GUID));

		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		#endregion
	
		#region Constructors
		
		public RASCONN():base()
		{
		}
	
		#endregion
	
		#region Accessors

		public IntPtr hrasConn
		{
			// Reads the whole pointer-sized handle.
			get{return ReadIntPtr(posConn);}
		}
		
		public string szEntryName
		{
			get{return ReadCString(posEntryName,RAS_MaxEntryName);}
			set{WriteCString(posEntryName,value,RAS_MaxEntryName);}
		}
		
		public string szDeviceType
		{
			get{return ReadCString(posDeviceType,RAS_MaxDeviceType);}
			set{WriteCString(posDeviceType,value,RAS_MaxDeviceType);}
		}
		
		public string szDeviceName
		{
			get{return ReadCString(posDeviceName,RAS_MaxDeviceName);}
			set{WriteCString(posDeviceName,value,RAS_MaxDeviceName);}
		}
		
		public string szPhonebook
		{
			get{return ReadCString(posPhonebook,RAS_MaxPath);}
			set{WriteCString(posPhonebook,value,RAS_MaxPath);}
		}
		
		#endregion
	}	

	#endregion

	#region RASDEVINFO

	/// <summary>
	/// A device-info block of fixed size holding the device type and name.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASDEVINFO:RasBase
	{
		#region Size of RASDEVINFO struct to pass to NativeMethod functions
		
		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
		
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
		
		// Offset of the TCHAR(1 byte) szDeviceType[RAS_MaxDeviceType + 1] member in the struct.
		public static int posDeviceType = posSize + DWORD;
		
		// Offset of the TCHAR(1 byte) szDeviceName[RAS_MaxDeviceName + 1] member in the struct.
		public static int posDeviceName = posDeviceType + RAS_MaxDeviceType + TERM;
		
		// Total Size of RASDEVINFO struct
		public static int structSize = posDeviceName + RAS_MaxDeviceName + TERM;

		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		
		#endregion
		
		#region Constructors
		
		public RASDEVINFO():base()
		{
		}
		
		#endregion
	
		#region Accessors

		public string szDeviceType
		{
			get{return ReadCString(posDeviceType,RAS_MaxDeviceType);}
			set{WriteCString(posDeviceType,value,RAS_MaxDeviceType);}
		}
        
		public string szDeviceName
		{
			get{return ReadCString(posDeviceName,RAS_MaxDeviceName);}
			set{WriteCString(posDeviceName,value,RAS_MaxDeviceName);}
		}        

		#endregion
	}

	#endregion

	#region RASCONNSTATUS

	/// <summary>
	/// A connection-status block of fixed size, containing the state, the error code and the device
	/// strings.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASCONNSTATUS:RasBase
	{
		#region Size of RASCONNSTATUS struct to pass to NativeMethod functions

		// These constants are used when passing Structs to NativeMethod functions.
		// The come directly from the <Ras.h> header file and should not be changed.
		// Note: Offsets are calculated based on their position in memory, starting with 0
		// Signed and unsigned values are the same length.
		// Default packing will be used for all struct members.
	
		// Offset of the DWORD(4 byte) dwSize member in the struct. (must be 0)
		public static int posSize = 0;
		
		// Offset of the RASCONNSTATE(4 byte) rasconnstate member in the struct.
		public static int posRasConnState = posSize + DWORD;
		
		// Offset of the DWORD(4 byte) dwError member in the struct.
		public static int posError = posRasConnState + DWORD;
		
		// Offset of the TCHAR(1 byte) szDeviceType[RAS_MaxDeviceType + 1] member in the struct.
		public static int posDeviceType = posError + DWORD;
		
		// Offset of the TCHAR(1 byte) szDeviceName[RAS_MaxDeviceName + 1] member in the struct.
		public static int posDeviceName = posDeviceType + RAS_MaxDeviceType + TERM;
		
		// Total Size of RASCONNSTATUS struct
		public static int structSize = posDeviceName + RAS_MaxDeviceName + TERM;

		protected override int Size{get{return structSize;}}

		protected override int posStructSize{get{return posSize;}}
		#endregion
	
		#region Constructors
		
		public RASCONNSTATUS():base()
		{
		}
	
		#endregion
	
		#region Accessors
		public RASCONNSTATE RasConnState
		{
			// The raw DWORD is cast straight to RASCONNSTATE, so a value the enum does not define
			// stays as an undefined enum value and does not throw.
			get{return (RASCONNSTATE)ReadInt32(posRasConnState);}
			// Writes the enum's underlying int value directly.
			set{WriteInt32(posRasConnState,(int)value);}
		}

		public int dwError
		{
			get{return ReadInt32(posError);}
			set{WriteInt32(posError,value);}
		}
		        
		public string szDeviceType
		{
			get{return ReadCString(posDeviceType,RAS_MaxDeviceType);}
			set{WriteCString(posDeviceType,value,RAS_MaxDeviceType);}
		}
        
		public string szDeviceName
		{
			get{return ReadCString(posDeviceName,RAS_MaxDeviceName);}
			set{WriteCString(posDeviceName,value,RAS_MaxDeviceName);}
		}
        
		#endregion
	}

	#endregion
}

/*
 * Declares managed copies of native IP helper and RAS types: numeric enums, sequential-layout
 * structs and a callback signature. None of them contain logic. Their values and field order are
 * what native code reads and writes, so a changed number, a reordered field or a resized field
 * alters what crosses the boundary. The enums come in two kinds. Flag sets give each member its
 * own bit so members combine with |, and the others are plain codes compared for equality.
 */
using System;
using System.Runtime.InteropServices;
using nsoftware.Sys.Internal.Private;

namespace nsoftware.Sys.Internal.Private {
	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum AdapterTypes
	{
		/// <summary>
		/// The codes are sparse, so casting an unlisted code to this enum gives an unnamed value
		/// rather than an error.
		/// </summary>
		MIB_IF_TYPE_OTHER = 1,
		MIB_IF_TYPE_ETHERNET = 6,
		MIB_IF_TYPE_TOKENRING = 9,
		MIB_IF_TYPE_FDDI = 15,
		MIB_IF_TYPE_PPP = 23,
		MIB_IF_TYPE_LOOPBACK = 24,
		MIB_IF_TYPE_SLIP = 28,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum EncryptionTypes
	{
		/// <summary>
		/// Plain consecutive codes from 0 to 3, which are not meant to be combined.
		/// </summary>
		ET_None = 0,
		ET_Require = 1,
		ET_RequireMax = 2,
		ET_Optional = 3,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum EntryFramingProtocols
	{
		/// <summary>
		/// Each member is a power of two, so several framings can be held in one value.
		/// </summary>
		RASFP_Ppp = 1,
		RASFP_Slip = 2,
		RASFP_Ras = 4,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum EntryOptions
	{
		/// <summary>
		/// Every member is its own bit from 0x0001 up to 0x010000, so options are set with | and
		/// tested with &amp;.
		/// </summary>
		RASEO_UseCountryAndAreaCodes = 0x0001,
		RASEO_SpecificIpAddr = 0x0002,
		RASEO_SpecificNameServers = 0x0004,
		RASEO_IpHeaderCompression = 0x0008,
		RASEO_RemoteDefaultGateway = 0x0010,
		RASEO_DisableLcpExtensions = 0x0020,
		RASEO_TerminalBeforeDial = 0x0040,
		RASEO_TerminalAfterDial = 0x0080,
		RASEO_ModemLights = 0x0100,
		RASEO_SwCompression = 0x0200,
		RASEO_RequireEncryptedPw = 0x0400,
		RASEO_RequireMsEncryptedPw = 0x0800,
		RASEO_RequireDataEncryption = 0x1000,
		RASEO_NetworkLogon = 0x2000,
		RASEO_UseLogonCredentials = 0x4000,
		RASEO_PromoteAlternates = (unchecked((int)0x8000)),
		RASEO_SecureLocalFiles = 0x010000,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum EntryProtocols
	{
		/// <summary>
		/// Bit values 1, 2 and 4, so several protocols combine in one field.
		/// </summary>
		RASNP_NetBEUI = 1,
		RASNP_Ipx = 2,
		RASNP_Ip = 4,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum EntryTypes
	{
		/// <summary>
		/// Consecutive codes from 1 to 4, not bits.
		/// </summary>
		RASET_Phone = 1,
		RASET_Vpn = 2,
		RASET_Direct = 3,
		RASET_Internet = 4,
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct GUID {
		/// <summary>
		/// The layout is a 4-byte, two 2-byte and an 8-byte field in that order, 16 bytes in all.
		/// </summary>
		public int Data1;
		public short Data2;
		public short Data3;
		public GUIDData Data8;
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct GUIDData {
		/// <summary>
		/// Eight separate byte fields make up a fixed 8-byte run. Their order is their position in
		/// memory, so they must stay in this sequence.
		/// </summary>
		public byte head;
		public byte byte1;
		public byte byte2;
		public byte byte3;
		public byte byte4;
		public byte byte5;
		public byte byte6;
		public byte byte7;
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum IF_OPER_STATUS
	{
		/// <summary>
		/// Later members count up implicitly, so Down is 2 and LowerLayerDown is 7.
		/// </summary>
		IfOperStatusUp = 1,
		IfOperStatusDown,
		IfOperStatusTesting,
		IfOperStatusUnknown,
		IfOperStatusDormant,
		IfOperStatusNotPresent,
		IfOperStatusLowerLayerDown,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum IPHLPAPIFieldSizes
	{
		/// <summary>
		/// These are buffer and field lengths rather than codes. Being enum members, they need a
		/// cast to int before use in arithmetic.
		/// </summary>
		MAX_ADAPTER_DESCRIPTION_LENGTH = 128,
		MAX_ADAPTER_NAME_LENGTH = 256,
		MAX_ADAPTER_ADDRESS_LENGTH = 8,
		DEFAULT_MINIMUM_ENTITIES = 32,
		MAX_HOSTNAME_LEN = 128,
		MAX_DOMAIN_NAME_LEN = 128,
		MAX_SCOPE_ID_LEN = 256,
		MAX_ADAPTER_NAME = 128,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum IP_DAD_STATE
	{
		/// <summary>
		/// Implicit numbering runs from Invalid 0 to Preferred 4.
		/// </summary>
		IpDadStateInvalid = 0,
		IpDadStateTentative,
		IpDadStateDuplicate,
		IpDadStateDeprecated,
		IpDadStatePreferred,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum IP_PREFIX_ORIGIN
	{
		IpPrefixOriginOther = 0,
		IpPrefixOriginManual,
		IpPrefixOriginWellKnown,
		IpPrefixOriginDhcp,
		IpPrefixOriginRouterAdvertisement,
		/// <summary>
		/// Unchanged is 16, set apart from the consecutive codes 0 to 4 above it.
		/// </summary>
		IpPrefixOriginUnchanged = 1 << 4,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum IP_SUFFIX_ORIGIN
	{
		IpSuffixOriginOther = 0,
		IpSuffixOriginManual,
		IpSuffixOriginWellKnown,
		IpSuffixOriginDhcp,
		IpSuffixOriginLinkLayerAddress,
		IpSuffixOriginRandom,
		/// <summary>
		/// As in the prefix enum, Unchanged is 16, after the consecutive codes 0 to 5.
		/// </summary>
		IpSuffixOriginUnchanged = 1 << 4,
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct LUID {
		/// <summary>
		/// The fields have no access modifier and are private, so the struct is useful only for its
		/// 8-byte layout, low part first.
		/// </summary>
		int LowPart;
		int HighPart;
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct MYFILETIME
	{
		/// <summary>
		/// The two halves make one 64-bit value, computed as ((ulong)dwHighDateTime &lt;&lt; 32) |
		/// dwLowDateTime.
		/// </summary>
		internal uint dwLowDateTime;
		internal uint dwHighDateTime;
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct MY_RASDIALDLG
	{
		/// <summary>
		/// Seven ints are followed by two pointers. The struct is 36 bytes in a 32-bit process and
		/// 48 bytes in a 64-bit one, because padding aligns the first pointer at offset 32.
		/// </summary>
		public int dwSize;
		public int hwndOwnder;
		public int dwFlags;
		public int xDlg;
		public int yDlg;
		public int dwSubEntry;
		public int dwError;
		public IntPtr reserved1;
		public IntPtr reserved2;
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum NET_IF_CONNECTION_TYPE
	{
		/// <summary>
		/// Implicit numbering gives 1 to 4, with MAXIMUM as the last value.
		/// </summary>
		NET_IF_CONNECTION_DEDICATED = 1,
		NET_IF_CONNECTION_PASSIVE,
		NET_IF_CONNECTION_DEMAND,
		NET_IF_CONNECTION_MAXIMUM,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum NET_IF_TUNNEL_TYPE
	{
		/// <summary>
		/// The values are sparse, with gaps between 2, 11, 13 and 14.
		/// </summary>
		TUNNEL_TYPE_NONE = 0,
		TUNNEL_TYPE_OTHER = 1,
		TUNNEL_TYPE_DIRECT = 2,
		TUNNEL_TYPE_6TO4 = 11,
		TUNNEL_TYPE_ISATAP = 13,
		TUNNEL_TYPE_TEREDO = 14,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum NodeTypes
	{
		/// <summary>
		/// Single bits 1, 2, 4 and 8.
		/// </summary>
		BROADCAST_NODETYPE = 1,
		PEER_TO_PEER_NODETYPE = 2,
		MIXED_NODETYPE = 4,
		HYBRID_NODETYPE = 8,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum RASCONNSTATE
	{
		/// <summary>
		/// The states run from OpenPort 0 to SubEntryDisconnected 23.
		/// </summary>
		RASCS_OpenPort = 0,
		RASCS_PortOpened,
		RASCS_ConnectDevice,
		RASCS_DeviceConnected,
		RASCS_AllDevicesConnected,
		RASCS_Authenticate,
		RASCS_AuthNotify,
		RASCS_AuthRetry,
		RASCS_AuthCallback,
		RASCS_AuthChangePassword,
		RASCS_AuthProject,
		RASCS_AuthLinkSpeed,
		RASCS_AuthAck,
		RASCS_ReAuthenticate,
		RASCS_Authenticated,
		RASCS_PrepareForCallback,
		RASCS_WaitForModemReset,
		RASCS_WaitForCallback,
		RASCS_Projected,
		RASCS_StartAuthentication,
		RASCS_CallbackComplete,
		RASCS_LogonNetwork,
		RASCS_SubEntryConnected,
		RASCS_SubEntryDisconnected,

		/// <summary>
		/// C# allows this forward reference, so Interactive is 0x1000 and the next three members
		/// are 0x1001 to 0x1003.
		/// </summary>
		RASCS_Interactive = RASCS_PAUSED,
		RASCS_RetryAuthentication,
		RASCS_CallbackSetByCaller,
		RASCS_PasswordExpired,

		/// <summary>
		/// Connected equals DONE at 0x2000, and Disconnected is 0x2001.
		/// </summary>
		RASCS_Connected = RASCS_DONE,
		RASCS_Disconnected,

		/// <summary>
		/// PAUSED and DONE share their values with Interactive and Connected, so ToString on either
		/// value may return either name.
		/// </summary>
		RASCS_PAUSED = 0x1000,
		RASCS_DONE = 0x2000,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum RASCREDMASK
	{
		/// <summary>
		/// Bit masks that mark which credential fields are present.
		/// </summary>
		RASCM_UserName = 0x00000001,
		RASCM_Password = 0x00000002,
		RASCM_Domain = 0x00000004,
	}

	// Sys_Private_Ws2_32 struct
	[StructLayout(LayoutKind.Sequential)]
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public struct RASIPADDR {
		/// <summary>
		/// Four bytes in memory order, with a at the lowest address.
		/// </summary>
		public byte a;
		public byte b;
		public byte c;
		public byte d;
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum RASNOTIFICATION
	{
		RASCN_Connection = 0x00000001,
		RASCN_Disconnection = 0x00000002,
		RASCN_BandwidthAdded = 0x00000004,
		RASCN_BandwidthRemoved = 0x00000008,

		/// <summary>
		/// The union of the four bits, which is 0xF.
		/// </summary>
		RASCN_All = RASCN_Connection | RASCN_Disconnection | RASCN_BandwidthAdded | RASCN_BandwidthRemoved,
	}

	// Sys_Private_Ws2_32 enum constants
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public enum RDEOptions
	{
		/// <summary>
		/// Each option is its own bit from 0x0001 to 0x2000, combined with |.
		/// </summary>
		RDEOPT_UsePrefixSuffix = 0x00000001,
		RDEOPT_PausedStates = 0x00000002,
		RDEOPT_IgnoreModemSpeaker = 0x00000004,
		RDEOPT_SetModemSpeaker = 0x00000008,
		RDEOPT_IgnoreSoftwareCompression = 0x00000010,
		RDEOPT_SetSoftwareCompression = 0x00000020,
		RDEOPT_DisableConnectedUI = 0x00000040,
		RDEOPT_DisableReconnectUI = 0x00000080,
		RDEOPT_DisableReconnect = 0x00000100,
		RDEOPT_NoUser = 0x00000200,
		RDEOPT_PauseOnScript = 0x00000400,
		RDEOPT_Router = 0x00000800,
		RDEOPT_CustomDial = (unchecked((int)0x00001000)),
		RDEOPT_UseCustomScripting = (unchecked((int)0x00002000)),
	}

	// Sys_Private_Ws2_32 delegate
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public delegate void RasDialFunc(
		[MarshalAs(UnmanagedType.U4)] int unMsg,
		[MarshalAs(UnmanagedType.U4)] int rasconnstate,
		[MarshalAs(UnmanagedType.U4)] int dwError);
}

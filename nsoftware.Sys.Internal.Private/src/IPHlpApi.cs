/*
 * Wraps the Windows IP Helper API so that its native network-configuration structures can be read
 * from managed code. Each wrapper class works on an unmanaged buffer through IPHlpApiStructBase,
 * reading fields at byte offsets computed from PTR_SIZE, and follows native Next pointers to walk
 * linked lists. The IP_ADAPTER_ADDRESSES, FIXED_INFO and IP_INTERFACE_INFO constructors fill their
 * buffers through a query, a resize and a retry; other wrappers only point into memory those calls
 * already filled. CIPHlpAPI declares the P/Invokes and builds higher-level results from these
 * wrappers, such as NetworkParameters, AdapterInfo lists, DHCP release or renew, and ARP lookups.
 */
using System;
using System.Runtime.InteropServices;
using System.Net;
using System.Text;
using System.Net.Sockets;
namespace nsoftware.Sys.Internal.Private
{
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class IP_ADAPTER_ADDRESSES : IPHlpApiStructBase
    {
        /// <summary>
        /// Size in bytes of the inline DHCPv6 client DUID array; posDhcpv6ClientDuidLength sits
        /// this many bytes after posDhcpv6ClientDuid.
        /// </summary>
        public const int MAX_DHCPV6_DUID_LENGTH = 130;

        /// <summary>
        /// Reports the computed layout size to the base class, which uses it for the initial buffer
        /// before any ReAlloc.
        /// </summary>
        protected override int Size { get { return structSize; } }

        /// <summary>
        /// Evaluated once per instance; a major version above 5 enables the properties past
        /// FirstPrefix, which otherwise return 0 or null without touching memory.
        /// </summary>
        bool isVista = (Environment.OSVersion.Version.Major > 5);

        /// <summary>
        /// Fills the buffer with the full adapter list: the first call uses the fixed struct size,
        /// and if the list is larger the API writes the required byte count into size, the buffer
        /// grows to it, and the call is retried once. AF_UNSPEC asks for both IPv4 and IPv6
        /// adapters, and 208u is passed unchanged on both calls.
        /// </summary>
        public IP_ADAPTER_ADDRESSES()
        {
            uint size = (uint)structSize;
            int ret = (int)CIPHlpAPI.GetAdaptersAddresses(NativeConstants.AF_UNSPEC, 208u, IntPtr.Zero, ptr, ref size);
            if (ret == NativeConstants.ERROR_BUFFER_OVERFLOW)
            {
                ReAlloc((int)size);
                ret = (int)CIPHlpAPI.GetAdaptersAddresses(NativeConstants.AF_UNSPEC, 208u, IntPtr.Zero, ptr, ref size);
            }
            // Any result other than success, including a second overflow if the adapter list grew
            // between the two calls, throws, so a constructed instance always holds filled data.
            if (ret != NativeConstants.ERROR_SUCCESS) throw new CSystemException(ret);
        }

        /// <summary>
        /// Wraps a node that lies inside a buffer another instance owns; false is passed to the
        /// base whatever the dispose argument is.
        /// </summary>
        public IP_ADAPTER_ADDRESSES(bool dispose, IntPtr ptr) : base(false, ptr) { }

        /// <summary>
        /// Static initializers run in declaration order, so each offset must come after the one it
        /// adds to; moving a line above its predecessor would make it read 0 and shift every later
        /// field.
        /// </summary>
        public static int posLength = 0;
        public static int posIfIndex = posLength + 4;
        public static int posNext = posIfIndex + 4;
        /// <summary>
        /// Worked example with PTR_SIZE of 8: posNext is 8, posAdapterName 16,
        /// posFirstUnicastAddress 24, and so on in steps of 8 up to posFriendlyName at 72 and
        /// posPhysicalAddress at 80.
        /// </summary>
        public static int posAdapterName = posNext + PTR_SIZE;
        public static int posFirstUnicastAddress = posAdapterName + PTR_SIZE;
        public static int posFirstAnycastAddress = posFirstUnicastAddress + PTR_SIZE;
        public static int posFirstMulticastAddress = posFirstAnycastAddress + PTR_SIZE;
        public static int posFirstDnsServerAddress = posFirstMulticastAddress + PTR_SIZE;
        public static int posDnsSuffix = posFirstDnsServerAddress + PTR_SIZE;
        public static int posDescription = posDnsSuffix + PTR_SIZE;
        public static int posFriendlyName = posDescription + PTR_SIZE;
        public static int posPhysicalAddress = posFriendlyName + PTR_SIZE;
        /// <summary>
        /// The physical address is an inline byte array, not a pointer, so the next field begins
        /// MAX_ADAPTER_ADDRESS_LENGTH bytes later.
        /// </summary>
        public static int posPhysicalAddressLength = posPhysicalAddress + NativeConstants.MAX_ADAPTER_ADDRESS_LENGTH;
        public static int posFlags = posPhysicalAddressLength + 4;
        public static int posMtu = posFlags + 4;
        public static int posIfType = posMtu + 4;
        public static int posOperStatus = posIfType + 4;
        public static int posIpv6IfIndex = posOperStatus + 4;
        public static int posZoneIndices = posIpv6IfIndex + 4;
        /// <summary>
        /// ZoneIndices is an inline array of 16 four-byte integers, so 64 bytes are skipped.
        /// </summary>
        public static int posFirstPrefix = posZoneIndices + (16 * 4);

        // stuff for Vista and above
        public static int posTransmitLinkSpeed = posFirstPrefix + PTR_SIZE;
        // these vista-specific fields are 64 bits (16 bytes), but because of structure alignment 
        // there is a "follows" field for alignment in the structure before this long, which
        // effectivly makes these fields 20 bytes sizes, which they arn't, soooo we use 8 for
        // the size, and the structure works.
        public static int posReceiveLinkSpeed = posTransmitLinkSpeed + 8;
        /// <summary>
        /// Both link speeds take 8 bytes each, so the WINS pointer starts 16 bytes after
        /// posTransmitLinkSpeed.
        /// </summary>
        public static int posFirstWinsServerAddress = posReceiveLinkSpeed + 8;
        public static int posFirstGatewayAddress = posFirstWinsServerAddress + PTR_SIZE;
        public static int posIpv4Metric = posFirstGatewayAddress + PTR_SIZE;
        public static int posIpv6Metric = posIpv4Metric + 4;
        // IF_LUID
        // Integer64 Value
        // Integer NetLuiIndex (32 bits)
        // Integer IfType (32 bits)
        // Integer Align (32-bit field added to align with the C ABI)
        public static int posLuid = posIpv6Metric + 4;
        // END IF_LUID
        // SOCKET_ADDRESS
        // PSOCKADDR lpSocketAddress
        // INT iSockaddrLength (32 bits)
        public static int posDhcpv4Server = posLuid + 8;
        // END SOCKET_ADDRESS
        // Integer (32 bits) ADAPTER_ADDRESSES::Align (added because posDhcpv4Server + PTR_SIZE = 32 bit aligned
        // The above calculation for posDhcpv4Server is correct...but because of structure padding the compiler uses
        // an extra 4 bytes on the x64 struct. so to compensate, we're adding 4 here to make it align. Otherwise we
        // we'd read *up* into the next memory field. Valid for 1.3 and 1.2
        public static int posCompartmentId = posDhcpv4Server + PTR_SIZE + 4; // ADDED to compensate for x64 size compiler difference. 
        /// <summary>
        /// From here on the offsets stack the pointer size and 4-byte fields in order; a change to
        /// any earlier size moves all of them.
        /// </summary>
        public static int posNetworkGuid = posCompartmentId + PTR_SIZE;
        public static int posConnectionType = posNetworkGuid + PTR_SIZE;
        public static int posNetworkGuid2 = posConnectionType + 4;
        public static int posTunnelType = posNetworkGuid2 + PTR_SIZE;

        // SOCKET_ADDRESS
        // PSOCKADDR lpSocketAddress
        // INT iSockaddrLength (32 bits)
        public static int posDhcpv6Server = posTunnelType + 4;
        // END SOCKET_ADDRESS
        // Integer(32 bits) ADAPTER_ADDRESSES::Align (added because posDhcpv6Server may not align)
        // The above calculation for posDhcpv6Server is correct...but because of structure padding the compiler uses
        // an extra 4 bytes on the x64 struct. so to compensate, we're adding 4 here to make it align. Otherwise we
        // we'd read *up* into the next memory field. Valid for 1.3 and 1.2
        public static int posDhcpv6ClientDuid = posDhcpv6Server + PTR_SIZE + 4; // ADDED to compensate for x64 size compiler difference.
        /// <summary>
        /// The DUID length field follows directly after the 130-byte DUID array.
        /// </summary>
        public static int posDhcpv6ClientDuidLength = posDhcpv6ClientDuid + MAX_DHCPV6_DUID_LENGTH;
        public static int posDhcpv6Iaid = posDhcpv6ClientDuidLength + 4;

        public static int posFirstDnsSuffix = posDhcpv6Iaid + 4;

        /// <summary>
        /// The total ends after the final pointer and is used as the first-call buffer size in the
        /// constructor.
        /// </summary>
        public static int structSize = posFirstDnsSuffix + PTR_SIZE;

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public int IfIndex
        {
            get { return ReadInt32(posIfIndex); }
        }

        public IP_ADAPTER_ADDRESSES Next
        {
            // Follows the native Next pointer; callers walk the list by repeating this until it
            // returns null, as GetAdapterInfo does.
            get { return ReadAdapterAddresses(ReadIntPtr(posNext)); }
        }

        public String AdapterName
        {
            get { return ReadPCHARString(posAdapterName); }
        }

        public PIP_ADAPTER_UNICAST_ADDRESS FirstUnicastAddress
        {
            get { return ReadAdapterUnicastAddress(ReadIntPtr(posFirstUnicastAddress)); }
        }

        public PIP_ADAPTER_ANYCAST_ADDRESS FirstAnycastAddress
        {
            get { return ReadAdapterAnycastAddress(ReadIntPtr(posFirstAnycastAddress)); }
        }

        public PIP_ADAPTER_MULTICAST_ADDRESS FirstMulticastAddress
        {
            get { return ReadAdapterMulticastAddress(ReadIntPtr(posFirstMulticastAddress)); }
        }

        public PIP_ADAPTER_DNS_SERVER_ADDRESS FirstDnsServerAddress
        {
            get { return ReadAdapterDnsServerAddress(ReadIntPtr(posFirstDnsServerAddress)); }
        }

        public String DnsSuffix
        {
            get { return ReadPWCHARString(posDnsSuffix); }
        }

        public String Description
        {
            get { return ReadPWCHARString(posDescription); }
        }

        public String FriendlyName
        {
            get { return ReadPWCHARString(posFriendlyName); }
        }

        public byte[] PhysicalAddress
        {
            // Returns the whole fixed-size array; only its first PhysicalAddressLength bytes hold
            // the address.
            get { return ReadBString(posPhysicalAddress, NativeConstants.MAX_ADAPTER_ADDRESS_LENGTH); }
        }

        public int PhysicalAddressLength
        {
            get { return ReadInt32(posPhysicalAddressLength); }
        }

        public int Flags
        {
            get { return ReadInt32(posFlags); }
        }

        public int Mtu
        {
            get { return ReadInt32(posMtu); }
        }

        public int IfType
        {
            get { return ReadInt32(posIfType); }
        }

        public IF_OPER_STATUS OperStatus
        {
            // The raw integer is cast without range checking, so unknown native values become
            // unnamed enum values.
            get { return (IF_OPER_STATUS)ReadInt32(posOperStatus); }
        }

        public int Ipv6IfIndex
        {
            get { return ReadInt32(posIpv6IfIndex); }
        }

        public int[] ZoneIndices
        {
            get
            {
                // Copies the 16 zone indices into a new array on each read, at a 4-byte stride:
                // element 3 comes from posZoneIndices + 12.
                int[] zi = new int[16];
                for (int i = 0; i < 16; ++i)
                {
                    zi[i] = ReadInt32(posZoneIndices + (i * 4));
                }
                return zi;
            }
        }

        public IP_ADAPTER_PREFIX FirstPrefix
        {
            get { return ReadAdapterPrefix(ReadIntPtr(posFirstPrefix)); }
        }

        // the below Vista-only properties are wrapped with an if statment
        // the if statement checks to see if we are on Vista or above OS
        // if the test passes, the value is returned, otherwise 0 or null is
        // returned by the property.
        public long TransmitLinkSpeed
        {
            // Reads all 8 bytes of the 64-bit speed; on versions with major 5 or lower the field
            // is not read and 0 is returned.
            get { if (isVista) { return ReadLong(posTransmitLinkSpeed, 8); } else { return 0; } }
        }

        public long ReceiveLinkSpeed
        {
            get { if (isVista) { return ReadLong(posReceiveLinkSpeed, 8); } else { return 0; } }
        }

        public PIP_ADAPTER_DNS_SERVER_ADDRESS FirstWinsServerAddress
        {
            // WINS and gateway lists share the layout of the DNS server list, so the same reader
            // is reused for them.
            get { if (isVista) { return ReadAdapterDnsServerAddress(ReadIntPtr(posFirstWinsServerAddress)); } else { return null; } }
        }

        public PIP_ADAPTER_DNS_SERVER_ADDRESS FirstGatewayAddress
        {
            get { if (isVista) { return ReadAdapterDnsServerAddress(ReadIntPtr(posFirstGatewayAddress)); } else { return null; } }
        }

        public int Ipv4Metric
        {
            get { if (isVista) { return ReadInt32(posIpv4Metric); } else { return 0; } }
        }

        public int Ipv6Metric
        {
            get { if (isVista) { return ReadInt32(posIpv6Metric); } else { return 0; } }
        }

        public int Luid
        {
            get { if (isVista) { return ReadInt32(posLuid); } else { return 0; } }
        }

        public IPAddress Dhcpv4Server
        {
            // Reads the SOCKET_ADDRESS at this offset and turns it into an IPAddress.
            get { if (isVista) { return ReadSocketAddress(posDhcpv4Server); } else { return null; } }
        }

        public int CompartmentId
        {
            get { if (isVista) { return ReadInt32(posCompartmentId); } else { return 0; } }
        }

        public int NetworkGuid
        {
            get { if (isVista) { return ReadInt32(posNetworkGuid); } else { return 0; } }
        }

        public NET_IF_CONNECTION_TYPE ConnectionType
        {
            // Older systems get the zero value of the enum instead of a read.
            get { if (isVista) { return (NET_IF_CONNECTION_TYPE)ReadInt32(posConnectionType); } else { return (NET_IF_CONNECTION_TYPE)0; } }
        }

        public int NetworkGuid2
        {
            get { if (isVista) { return ReadInt32(posNetworkGuid2); } else { return 0; } }
        }

    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class PIP_ADAPTER_UNICAST_ADDRESS : IPHlpApiStructBase
    {
        /// <summary>
        /// Same header as the adapter record: 4-byte Length, 4-byte Flags, then the Next pointer.
        /// </summary>
        public static int posLength = 0;
        public static int posFlags = posLength + 4;
        public static int posNext = posFlags + 4;
        public static int posAddress = posNext + PTR_SIZE;
        /// <summary>
        /// Address is a SOCKET_ADDRESS of a pointer plus a 4-byte length, hence PTR_SIZE + 4 before
        /// PrefixOrigin.
        /// </summary>
        public static int posPrefixOrigin = posAddress + PTR_SIZE + 4;
        public static int posSuffixOrigin = posPrefixOrigin + 4;
        public static int posDadState = posSuffixOrigin + 4;
        public static int posValidLifetime = posDadState + 4;
        public static int posPreferredLifetime = posValidLifetime + 4;
        public static int posLeaseLifetime = posPreferredLifetime + 4;
        public static int posOnLinkPrefixLength = posLeaseLifetime + 4;

        public static int structSize = posOnLinkPrefixLength + 4;

        protected override int Size { get { return structSize; } }

        public PIP_ADAPTER_UNICAST_ADDRESS(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public int Flags
        {
            get { return ReadInt32(posFlags); }
        }

        public PIP_ADAPTER_UNICAST_ADDRESS Next
        {
            get { return ReadAdapterUnicastAddress(ReadIntPtr(posNext)); }
        }

        public IPAddress Address
        {
            get { return ReadSocketAddress(posAddress); }
        }

        public IP_PREFIX_ORIGIN PrefixOrigin
        {
            get { return (IP_PREFIX_ORIGIN)ReadInt32(posPrefixOrigin); }
        }

        public IP_SUFFIX_ORIGIN SuffixOrigin
        {
            get { return (IP_SUFFIX_ORIGIN)ReadInt32(posSuffixOrigin); }
        }

        public IP_DAD_STATE DadState
        {
            get { return (IP_DAD_STATE)ReadInt32(posDadState); }
        }

        public ulong ValidLifetime
        {
            // Reads 4 bytes and widens them, so the result is never above 32 bits.
            get { return (ulong)ReadLong(posValidLifetime, 4); }
        }

        public ulong PreferredLifetime
        {
            get { return (ulong)ReadLong(posPreferredLifetime, 4); }
        }

        public ulong LeaseLifetime
        {
            get { return (ulong)ReadLong(posLeaseLifetime, 4); }
        }

        public uint OnLinkPrefixLength
        {
            // Only one byte is read for the prefix length, which fits its 0 to 128 range.
            get { return ReadByte(posOnLinkPrefixLength); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class PIP_ADAPTER_ANYCAST_ADDRESS : IPHlpApiStructBase
    {
        public static int posLength = 0;
        public static int posFlags = posLength + 4;
        public static int posNext = posFlags + 4;
        public static int posAddress = posNext + PTR_SIZE;

        /// <summary>
        /// The record ends after the SOCKET_ADDRESS, which is a pointer plus a 4-byte length.
        /// </summary>
        public static int structSize = posAddress + PTR_SIZE + 4;

        protected override int Size { get { return structSize; } }

        public PIP_ADAPTER_ANYCAST_ADDRESS(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public long Alignment
        {
            // Reads Length and Flags together as one 8-byte value starting at offset 0.
            get { return ReadLong(posLength, 8); }
        }

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public PIP_ADAPTER_ANYCAST_ADDRESS Next
        {
            get { return ReadAdapterAnycastAddress(ReadIntPtr(posNext)); }
        }

        public IPAddress Address
        {
            get { return ReadSocketAddress(posAddress); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class PIP_ADAPTER_MULTICAST_ADDRESS : IPHlpApiStructBase
    {
        public static int posLength = 0;
        public static int posFlags = posLength + 4;
        public static int posNext = posFlags + 4;
        public static int posAddress = posNext + PTR_SIZE;

        public static int structSize = posAddress + PTR_SIZE + 4;

        protected override int Size { get { return structSize; } }

        public PIP_ADAPTER_MULTICAST_ADDRESS(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public long Alignment
        {
            get { return ReadLong(posLength, 8); }
        }

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public PIP_ADAPTER_MULTICAST_ADDRESS Next
        {
            get { return ReadAdapterMulticastAddress(ReadIntPtr(posNext)); }
        }

        public IPAddress Address
        {
            get { return ReadSocketAddress(posAddress); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class PIP_ADAPTER_DNS_SERVER_ADDRESS : IPHlpApiStructBase
    {
        public static int posLength = 0;
        public static int posFlags = posLength + 4;
        public static int posNext = posFlags + 4;
        public static int posAddress = posNext + PTR_SIZE;

        /// <summary>
        /// Same layout as the anycast and multicast records, so the size comes out the same.
        /// </summary>
        public static int structSize = posAddress + PTR_SIZE + 4;

        protected override int Size { get { return structSize; } }

        public PIP_ADAPTER_DNS_SERVER_ADDRESS(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public long Alignment
        {
            get { return ReadLong(posLength, 8); }
        }

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public PIP_ADAPTER_DNS_SERVER_ADDRESS Next
        {
            get { return ReadAdapterDnsServerAddress(ReadIntPtr(posNext)); }
        }

        public IPAddress Address
        {
            get { return ReadSocketAddress(posAddress); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class IP_ADAPTER_PREFIX : IPHlpApiStructBase
    {
        public static int posLength = 0;
        public static int posFlags = posLength + 4;
        public static int posNext = posFlags + 4;
        public static int posAddress = posNext + PTR_SIZE;
        /// <summary>
        /// PrefixLength follows the SOCKET_ADDRESS, which takes a pointer plus 4 bytes.
        /// </summary>
        public static int posPrefixLength = posAddress + PTR_SIZE + 4;

        public static int structSize = posPrefixLength + 4;

        protected override int Size { get { return structSize; } }

        public IP_ADAPTER_PREFIX(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public long Alignment
        {
            get { return ReadLong(posLength, 8); }
        }

        public int Length
        {
            get { return ReadInt32(posLength); }
        }

        public IP_ADAPTER_PREFIX Next
        {
            get { return ReadAdapterPrefix(ReadIntPtr(posNext)); }
        }

        public IPAddress Address
        {
            get { return ReadSocketAddress(posAddress); }
        }

        public int PrefixLength
        {
            get { return ReadInt32(posPrefixLength); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class IP_ADAPTER_DNS_SUFFIX : IPHlpApiStructBase
    {
        const int MAX_DNS_SUFFIX_STRING_LENGTH = 256;

        public static int posNext = 0;
        public static int posSuffix = posNext + PTR_SIZE;

        /// <summary>
        /// The suffix is stored inline after the Next pointer, so the size adds the full 256-byte
        /// buffer.
        /// </summary>
        public static int structSize = posSuffix + MAX_DNS_SUFFIX_STRING_LENGTH;

        protected override int Size { get { return structSize; } }

        public IP_ADAPTER_DNS_SUFFIX(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public IP_ADAPTER_DNS_SUFFIX Next
        {
            get { return ReadAdapterDnsSuffix(ReadIntPtr(posNext)); }
        }

        public String Suffix
        {
            // Reads the inline text from the node itself, limited to MAX_DNS_SUFFIX_STRING_LENGTH
            // bytes.
            get { return ReadCString(posSuffix, MAX_DNS_SUFFIX_STRING_LENGTH); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class FIXED_INFO : IPHlpApiStructBase
    {
        public static int posHostName = 0;
        /// <summary>
        /// Each name buffer is its maximum length plus 4 bytes, so the next field starts after the
        /// whole array.
        /// </summary>
        public static int posDomainName = posHostName + NativeConstants.MAX_HOSTNAME_LEN + 4;
        public static int posCurrentDnsServer = posDomainName + NativeConstants.MAX_DOMAIN_NAME_LEN + 4;
        public static int posDnsServerList = posCurrentDnsServer + PTR_SIZE;
        /// <summary>
        /// DnsServerList is an embedded IP_ADDR_STRING, not a pointer, so its full struct size is
        /// skipped.
        /// </summary>
        public static int posNodeType = posDnsServerList + IP_ADDR_STRING.structSize;
        public static int posScopeId = posNodeType + 4;
        public static int posEnableRouting = posScopeId + NativeConstants.MAX_SCOPE_ID_LEN + 4;
        public static int posEnableProxy = posEnableRouting + 4;
        public static int posEnableDns = posEnableProxy + 4;
        public static int structSize = posEnableDns + 4;

        protected override int Size { get { return structSize; } }

        /// <summary>
        /// Uses the same grow-and-retry pattern as the adapter query: on ERROR_BUFFER_OVERFLOW the
        /// API returns the needed length in outBufLen, the buffer is resized and the call repeated
        /// once, and any other result throws.
        /// </summary>
        public FIXED_INFO()
        {
            int outBufLen = structSize;
            int ret = CIPHlpAPI.GetNetworkParams(ptr, ref outBufLen);
            if (ret == (int)NativeConstants.ERROR_BUFFER_OVERFLOW)
            {
                ReAlloc(outBufLen);
                ret = CIPHlpAPI.GetNetworkParams(ptr, ref outBufLen);
            }
            if (ret != (int)NativeConstants.ERROR_SUCCESS) throw new CSystemException(ret);
        }

        public String HostName
        {
            // The string limit is the distance to the next field, which equals the inline buffer
            // size.
            get { return ReadCString(posHostName, posDomainName - posHostName); }
        }

        public String DomainName
        {
            get { return ReadCString(posDomainName, posCurrentDnsServer - posDomainName); }
        }

        public IP_ADDR_STRING CurrentDnsServer
        {
            // CurrentDnsServer is a pointer that is followed, while DnsServerList below is read in
            // place at its offset.
            get { return ReadAddrString(ReadIntPtr(posCurrentDnsServer)); }
        }

        public IP_ADDR_STRING DnsServerList
        {
            get { return ReadAddrString(posDnsServerList); }
        }

        public int NodeType
        {
            get { return ReadInt32(posNodeType); }
        }

        public String ScopeId
        {
            get { return ReadCString(posScopeId, posEnableRouting - posScopeId); }
        }

        public bool EnableRouting
        {
            // Any nonzero integer counts as true.
            get { return ReadInt32(posEnableRouting) != 0; }
        }

        public bool EnableProxy
        {
            get { return ReadInt32(posEnableProxy) != 0; }
        }

        public bool EnableDns
        {
            get { return ReadInt32(posEnableDns) != 0; }
        }
    }

	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class IP_ADAPTER_INDEX_MAP : IPHlpApiStructBase
    {
        public static int posIndex = 0;
        public static int posName = posIndex + 4;
        /// <summary>
        /// One map entry is a 4-byte index plus a 256-byte inline name, so 260 bytes in all.
        /// </summary>
        public static int structSize = posName + 256;

        protected override int Size { get { return structSize; } }

        public IP_ADAPTER_INDEX_MAP(bool dispose, IntPtr ptr) : base(dispose, ptr) { }

        public int Index
        {
            get { return ReadInt32(posIndex); }
        }

        public String Name
        {
            // The name length is taken from the entry's own size, so it never reads past the
            // 256-byte field.
            get { return ReadCString(posName, structSize - posName, false); }
        }
    }
	
	/// This struct has a lot of public fields -- we want to prohibit them from display on intellisense.
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class IP_INTERFACE_INFO : IPHlpApiStructBase
    {
        /// <summary>
        /// Starts empty so that NumAdapters and Adapter return an empty array, not null, before the
        /// constructor fills it.
        /// </summary>
        private IP_ADAPTER_INDEX_MAP[] adapterMap = new IP_ADAPTER_INDEX_MAP[0];

        public static int posNumAdapters = 0;
        public static int posAdapter = posNumAdapters + 4;
        public static int structSize = posAdapter + IP_ADAPTER_INDEX_MAP.structSize;

        public IP_INTERFACE_INFO()
        {
            int outBufLen = structSize;
            // Unlike the other queries, GetInterfaceInfo signals a small buffer with
            // ERROR_INSUFFICIENT_BUFFER, so that code triggers the single resize and retry here.
            int ret = CIPHlpAPI.GetInterfaceInfo(ptr, ref outBufLen);
            if (ret == (int)NativeConstants.ERROR_INSUFFICIENT_BUFFER)
            {
                ReAlloc(outBufLen);
                ret = CIPHlpAPI.GetInterfaceInfo(ptr, ref outBufLen);
            }
            if (ret != (int)NativeConstants.ERROR_SUCCESS) throw new CSystemException(ret);

            // The count written by the API sizes the array; a count of 0 leaves the loop below
            // without iterations.
            adapterMap = new IP_ADAPTER_INDEX_MAP[ReadInt32(posNumAdapters)];
            // Pointer arithmetic is done on a 64-bit integer so the same code works with either
            // pointer width.
            long start = ptr.ToInt64() + posAdapter;
            for (int i = 0; i < adapterMap.Length; ++i)
            {
                // Entries lie back to back in the same buffer: with 260-byte entries, entry 2
                // starts at ptr + 4 + 520. These wrappers pass false to the base and point into
                // memory this instance holds.
                IntPtr temp = new IntPtr(start + (i * IP_ADAPTER_INDEX_MAP.structSize));
                adapterMap[i] = new IP_ADAPTER_INDEX_MAP(false, temp);
            }
        }

        protected override int Size { get { return structSize; } }

        public int NumAdapters
        {
            // Returns the array length, which equals the count read at construction, without
            // reading native memory again.
            get { return adapterMap.Length; }
        }

        public IP_ADAPTER_INDEX_MAP[] Adapter
        {
            get { return adapterMap; }
        }
    }
	
    /// This class contains the bulk of the P/Invokes to IPHlpAPI.DLL -- those api's are listed here,
    /// and wrapper API's are after the P/Invokes.
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class CIPHlpAPI
    {
        #region P/Invoke's: Built-in Imports
        /// <summary>
        /// Returns the Win32 error code, with ERROR_SUCCESS on success and ERROR_BUFFER_OVERFLOW
        /// when size is too small; size is updated in both directions.
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetNetworkParams(IntPtr info, ref Int32 size);
        #endregion
        #region P/Invokes
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetAdaptersInfo(IntPtr pAdapterInfo, ref int pOutBufLen);

        /// <summary>
        /// http://msdn.microsoft.com/en-us/library/aa366058(v=vs.85).aspx
        ///
        ///  ULONG WINAPI GetAdaptersAddresses(
        ///  _In_     ULONG Family,
        ///  _In_     ULONG Flags,
        ///  _In_     PVOID Reserved,
        ///  _Out_    PIP_ADAPTER_ADDRESSES pAdapterAddresses,
        ///  _Inout_  PULONG pOutBufLen
        /// );
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static uint GetAdaptersAddresses(uint family, uint flags, IntPtr reserved, IntPtr pAdaptersAddresses, ref uint pOutBufLen);

        /// <summary>
        /// http://msdn.microsoft.com/en-us/library/dd721849.aspx
        /// 
        /// INT WINAPI ConvertLengthToIpv4Mask(
        ///  _In_         ULONG MaskLength,
        ///  _Out_        PULONG Mask
        ///);
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
         internal extern static uint ConvertLengthToIpv4Mask(uint maskLength, ref int mask);

        /// <summary>
        /// Looks up an interface index from an adapter name and writes it through IfIndex.
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetAdapterIndex(string AdapterName, ref Int64 IfIndex);

        /// <summary>
        /// Takes a pointer to an IP_ADAPTER_INDEX_MAP entry, as DHCPReleaseRenew passes.
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int IpReleaseAddress(IntPtr AdapterInfo);

        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetPerAdapterInfo(int IfIndex, IntPtr pPerAdapterInfo, ref int pOutBufLen);

        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int IpRenewAddress(IntPtr AdapterInfo);

        /// <summary>
        /// Sends an ARP request for DestIP and writes the hardware address into pMacAddr, updating
        /// PhyAddrLen with the byte count written.
        /// </summary>
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int SendARP(int DestIP, int SrcIP, ref Int64 pMacAddr, ref int PhyAddrLen);

        // used to poll for interfaces (like VPN tunnel interfaces) that can't be found with GetAdapterInfo
        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetInterfaceInfo(IntPtr pIfTable, ref int dwOutBufLen);

        [DllImport("IPHlpAPI.DLL", CharSet = CharSet.Auto)]
        internal extern static int GetNumberOfInterfaces(ref int pdwNumIf);
        #endregion

        #region Automation APIIs
        /// <summary>
        /// Release or renew the current DHCP address
        /// </summary>
        public static void DHCPReleaseRenew(String adapterName, bool release)
        {
            // Building the interface list may throw before any adapter is touched.
            IP_INTERFACE_INFO info = new IP_INTERFACE_INFO();
            // Both sides are upper-cased, so the substring match below ignores case.
            adapterName = adapterName.ToUpper();
            for (int i = 0; i < info.NumAdapters; ++i)
            {
                // The first entry whose name contains the given text is the only one acted on;
                // later matches are ignored.
                IP_ADAPTER_INDEX_MAP temp = info.Adapter[i];
                // only release if the name of the adapter is given (note the adapter is what needs to be given, not the connecction name.
                if (temp.Name.ToUpper().IndexOf(adapterName) >= 0)
                {
                    int ret;
                    if (release)
                    {
                        // The map entry is cast to a native pointer through a conversion defined
                        // on the wrapper type, so the API receives the entry inside the interface
                        // buffer.
                        ret = CIPHlpAPI.IpReleaseAddress((IntPtr)info.Adapter[i]);
                    }
                    else
                    {
                        ret = CIPHlpAPI.IpRenewAddress((IntPtr)info.Adapter[i]);
                    }
                    // A nonzero API result throws; on success the method returns right away.
                    if (ret != 0) throw new CSystemException(ret);
                    return;
                }
            }
            // Reached only when no entry's name contains the given text.
            throw new Exception("Could not find an adapter matching the given name.");
        }

        /// <summary>
        /// Returns the Mac address of the remote host by using the ARP API.
        /// </summary>
        public static String GetMacAddress(String ipAddress)
        {
            // The first resolved address is the ARP target.
            IPHostEntry entry = Dns.Resolve(ipAddress);
            if (entry.AddressList.Length == 0) throw new Exception("Cannot resolve remote host.");
            // The IPAddress value is truncated to 32 bits, so only an IPv4 address gives a usable
            // target.
            int destIp = (int)entry.AddressList[0].Address;
            entry = Dns.Resolve(Dns.GetHostName());
            if (entry.AddressList.Length == 0) throw new Exception("Cannot resolve local host.");
            int srcIp = 0;
            // Each IPv4 local address overwrites the one before, so the last IPv4 address in the
            // list becomes the source; with none, srcIp stays 0.
            for (int i = 0; i < entry.AddressList.Length; ++i)
            {
                if (entry.AddressList[i].AddressFamily == AddressFamily.InterNetwork)
                {
                    srcIp = (int)entry.AddressList[i].Address;
                }
            }

            Int64 macAddr = 0;
            // Starts as the room for a 6-byte MAC; SendARP may lower it to the length it actually
            // wrote.
            int len = 6;
            int ret = CIPHlpAPI.SendARP(destIp, srcIp, ref macAddr, ref len);
            if (ret != (int)NativeConstants.ERROR_SUCCESS) throw new CSystemException(ret);

            // The result is packed least significant byte first, so byte i is shifted down 8 * i
            // bits: 0x1B0A yields mac[0] = 0x0A and mac[1] = 0x1B.
            byte[] mac = new byte[len];
            for (int i = 0; i < len; ++i)
            {
                mac[i] = (byte)((macAddr >> (8 * i)) & 0xFF);
            }
            StringBuilder addr = new StringBuilder();
            for (int i = 0; i < len; ++i)
            {
                // Each byte gets a leading zero below 0x10 and bytes are joined with hyphens, so
                // 0x0A then 0x1B becomes "0A-1B".
                addr.Append(String.Format("{0}{1}{2:X}", i > 0 ? "-" : "", mac[i] < 0x10 ? "0" : "", mac[i]));
            }
            return addr.ToString();
        }

        /// <summary>
        /// Returns the IP of the DNS server currently in use by the computer.
        /// </summary>
        public static String GetDnsServer()
        {
            // The constructor throws if the network parameters cannot be read.
            FIXED_INFO info = new FIXED_INFO();
            // Prefers the server referenced by CurrentDnsServer, then falls back to the first
            // entry of the inline list.
            if (info.CurrentDnsServer != null) return info.CurrentDnsServer.IpAddress.Str;
            if (info.DnsServerList != null) return info.DnsServerList.IpAddress.Str;
            return null;
        }

        /// <summary>
        /// Return data about the netowrk interface configuration of the local system.
        /// </summary>
        public static NetworkParameters GetNetworkParams()
        {
            // Copies the fixed fields directly, then splits the DNS servers into a primary server
            // and the rest.
            FIXED_INFO info = new FIXED_INFO();
            NetworkParameters netParams = new NetworkParameters();
            netParams.hostName = info.HostName;
            netParams.domainName = info.DomainName;
            netParams.nodeType = info.NodeType;
            IP_ADDR_STRING dns = info.CurrentDnsServer;
            // With a current server, it is the primary and the whole inline list, including its
            // first entry, becomes the others.
            if (dns != null)
            {
                netParams.dnsServer = dns.IpAddress.Str;
                dns = info.DnsServerList;
            }
            else
            {
                // Without one, the first list entry becomes the primary and the list is continued
                // from its Next; if the list is also missing, dnsServer keeps its default and the
                // others come out empty.
                dns = info.DnsServerList;
                if (dns != null)
                {
                    netParams.dnsServer = dns.IpAddress.Str;
                    dns = dns.Next;
                }
            }
            // The one-argument overload includes the entry it is given, so with list A, B, C and a
            // current server this gives "A B C".
            netParams.otherDNSServers = BuildIPAddressList(dns);
            netParams.scopeId = info.ScopeId;
            netParams.routingEnabled = info.EnableRouting;
            netParams.proxyEnabled = info.EnableProxy;
            netParams.dnsEnabled = info.EnableDns;
            return netParams;
        }

        /// <summary>
        /// Modern path: on a major version above 4 and unless useOldApi is set, the
        /// GetAdaptersAddresses wrappers are used; otherwise IP_ADAPTER_INFO is used.
        /// </summary>
        public static void GetAdapterInfo(System.Collections.IList adapters, bool useOldApi)
        {
            if (Environment.OSVersion.Version.Major > 4 && !useOldApi)
            {
                IP_ADAPTER_ADDRESSES addresses = new IP_ADAPTER_ADDRESSES();
                // The caller's list is cleared only after the native query succeeded, so a thrown
                // exception leaves its old contents in place.
                adapters.Clear();
                // Walks the linked list from the head, adding one AdapterInfo per node until Next
                // returns null.
                for (IP_ADAPTER_ADDRESSES temp = addresses; temp != null; temp = temp.Next)
                {
                    adapters.Add(new AdapterInfo(temp));
                }
            }
            else
            {
                IP_ADAPTER_INFO info = new IP_ADAPTER_INFO();
                adapters.Clear();
                for (IP_ADAPTER_INFO temp = info; temp != null; temp = temp.Next)
                {
                    adapters.Add(new AdapterInfo(temp));
                }
            }
        }

        public static String BuildIPAddressList(IP_ADDR_STRING addrStr)
        {
            return BuildIPAddressList(addrStr, true);
        }

        public static String BuildIPAddressList(IP_ADDR_STRING addrStr, bool getFirst)
        {
            // A null wrapper or one holding a zero pointer yields an empty string rather than an
            // exception.
            if (addrStr == null || addrStr.ptr == IntPtr.Zero) return "";
            StringBuilder builder = new StringBuilder();
            // With getFirst false the first entry is skipped: for A, B, C the result is "B C"
            // instead of "A B C".
            if (getFirst && addrStr.IpAddress != null)
            {
                builder.Append(addrStr.IpAddress.Str);
            }
            // Stops when there is no next node or when Next points back to the current node, which
            // would otherwise loop forever; entries are joined with single spaces.
            while (addrStr.Next != null && addrStr.Next.ptr != addrStr.ptr)
            {
                addrStr = addrStr.Next;
                if (addrStr.IpAddress != null)
                {
                    if (builder.Length > 0)
                    {
                        builder.Append(" ");
                    }
                    builder.Append(addrStr.IpAddress.Str);
                }
            }
            return builder.ToString();
        }
        #endregion
    }

    /// This class has a lot of public fields -- we want to prohibit them from display on intellisense.
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public class NetworkParameters
    {
        /// <summary>
        /// Defaults are empty strings and false, so a field GetNetworkParams does not set, such as
        /// dnsServer with no DNS servers, reads as "" rather than null.
        /// </summary>
        public String hostName = "";
        public String domainName = "";
        public String dnsServer = "";
        public String otherDNSServers = "";
        public int nodeType = 0;
        public String scopeId = "";
        public bool routingEnabled = false;
        public bool proxyEnabled = false;
        public bool dnsEnabled = false;
    }
}

/*
 * Reads the adapter list that `GetAdaptersInfo` returns. The parameterless constructor fills an
 * owned buffer with the first adapter record. Each record links to the next through `Next`, which
 * returns a non-owning view. The properties read fields at offsets built up from `PTR_SIZE`, so
 * the layout follows the pointer width of the process.
 */
using System;
using System.ComponentModel;

namespace nsoftware.Sys.Internal.Private
{
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class IP_ADAPTER_INFO : IPHlpApiStructBase
	{
		/// <summary>
		/// Worked layout for 8-byte pointers: ComboIndex 8, AdapterName 12, Description 272,
		/// AddressLength 404, Address 408, Index 416, AdapterType 420, DhcpEnabled 424,
		/// CurrentIpAddress 432, IpAddressList 440. Each later offset is computed from the one
		/// before it, so changing any earlier size shifts all the later offsets.
		/// </summary>
		public static int posNext				= 0;
		public static int posComboIndex			= posNext + PTR_SIZE;
		public static int posAdapterName		= posComboIndex + 4;	// char[MAX_ADAPTER_NAME_LENGTH + 4]
		public static int posDescription		= posAdapterName + MAX_ADAPTER_NAME_LENGTH + 4;	// char[MAX_ADAPTER_DESCRIPTION_LENGTH + 4]
		public static int posAddressLength		= posDescription + MAX_ADAPTER_DESCRIPTION_LENGTH + 4;	// uint
		public static int posAddress			= posAddressLength + 4;	// byte[8]
		public static int posIndex				= posAddress + MAX_ADAPTER_ADDRESS_LENGTH;
		public static int posAdapterType		= posIndex + 4;
		/// <summary>
		/// This slot is `PTR_SIZE` wide, but `DhcpEnabled` reads only its first 4 bytes.
		/// </summary>
		public static int posDhcpEnabled		= posAdapterType + 4;
		public static int posCurrentIpAddress	= posDhcpEnabled + PTR_SIZE;
		public static int posIpAddressList		= posCurrentIpAddress + PTR_SIZE;
		public static int posGatewayList		= posIpAddressList + IP_ADDR_STRING.structSize;
		public static int posDhcpServer			= posGatewayList + IP_ADDR_STRING.structSize;
		public static int posHaveWins			= posDhcpServer + IP_ADDR_STRING.structSize;
		public static int posPrimaryWinsServer	= posHaveWins + PTR_SIZE;
		public static int posSecondaryWinsServer= posPrimaryWinsServer + IP_ADDR_STRING.structSize;
		public static int posLeaseObtained		= posSecondaryWinsServer + IP_ADDR_STRING.structSize;
		public static int posLeaseExpires		= posLeaseObtained + PTR_SIZE;
		
		public static int structSize = posLeaseExpires + PTR_SIZE;
		
		protected override int Size
		{
			get { return structSize; }
		}
		
		/// <summary>
		/// The buffer starts at `structSize`. If the call reports an overflow, the buffer is
		/// reallocated to the size it reports and the call is retried once. Any nonzero result,
		/// including a second overflow, throws. `Size` stays `structSize`, so reads on this object
		/// are bounds-checked against one record, while later records are reached through `Next`.
		/// </summary>
		public IP_ADAPTER_INFO()
		{
			int size = structSize;
			
			int err = CIPHlpAPI.GetAdaptersInfo(ptr,ref size);

			//throw away buffer and resize if insufficient memory
			if(err == CError.ERROR_BUFFER_OVERFLOW)
			{
				ReAlloc(size);
				err = CIPHlpAPI.GetAdaptersInfo(ptr,ref size);
			}
			
			if(err != 0)
			{
				throw new CSystemException(err);
			}
		}
		/// <summary>
		/// The `dispose` argument is not forwarded; `false` is always passed, so this view never
		/// frees memory.
		/// </summary>
		public IP_ADAPTER_INFO(bool dispose, IntPtr ptr) : base(false,ptr)
		{
		}
		public IP_ADAPTER_INFO Next
		{
			get { return ReadAdapterInfo(ReadIntPtr(posNext)); }
		}
		public int ComboIndex
		{
			get { return ReadInt32(posComboIndex); }
		}
		public string AdapterName
		{
			get { return ReadCString(posAdapterName,posDescription - posAdapterName); }
		}
		public string Description
		{
			get { return ReadCString(posDescription,posAddressLength - posDescription); }
		}
		/// <summary>
		/// The reported length is clamped to 8, so `Address` never reads past its 8-byte field; a
		/// reported 6 gives 6 bytes, and a reported 20 gives 8.
		/// </summary>
		public int AddressLength
		{
			get { return Math.Min(MAX_ADAPTER_ADDRESS_LENGTH,ReadInt32(posAddressLength)); }
		}
		public byte[] Address
		{
			get { return ReadBString(posAddress,AddressLength); }
		}
		public int Index
		{
			get { return ReadInt32(posIndex); }
		}
		public int AdapterType
		{
			get { return ReadInt32(posAdapterType); }
		}
		public bool DhcpEnabled
		{
			get { return ReadInt32(posDhcpEnabled) != 0; }
		}
		/// <summary>
		/// A pointer field, unlike the inline lists below it; a zero pointer gives null.
		/// </summary>
		public IP_ADDR_STRING CurrentIpAddress
		{
			get { return ReadAddrString(ReadIntPtr(posCurrentIpAddress)); }
		}
		public IP_ADDR_STRING IpAddressList
		{
			get { return ReadAddrString(posIpAddressList); }
		}
		public IP_ADDR_STRING GatewayList
		{
			get { return ReadAddrString(posGatewayList); }
		}
		public IP_ADDR_STRING DhcpServer
		{
			get { return ReadAddrString(posDhcpServer); }
		}
		public bool HaveWins
		{
			get { return ReadInt32(posHaveWins) != 0; }
		}
		public IP_ADDR_STRING PrimaryWinsServer
		{
			get { return ReadAddrString(posPrimaryWinsServer); }
		}
		public IP_ADDR_STRING SecondaryWinsServer
		{
			get { return ReadAddrString(posSecondaryWinsServer); }
		}
		public DateTime LeaseObtained
		{
			// The stored value is taken as whole seconds: 10,000,000 ticks of 100 ns make one
			// second. It is added to `DATE_OFFSET` and converted to local time. Only the low 4
			// bytes of the `PTR_SIZE` slot are read.
			get { return new DateTime(DATE_OFFSET + (Int64)ReadInt32(posLeaseObtained) * 10000000).ToLocalTime(); }
		}
		public DateTime LeaseExpires
		{
			get { return new DateTime(DATE_OFFSET + (Int64)ReadInt32(posLeaseExpires) * 10000000).ToLocalTime(); }
		}

		public const Int64 DATE_OFFSET = 621355968000000000;
	}

}

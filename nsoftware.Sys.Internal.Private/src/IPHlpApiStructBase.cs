/*
 * Base for the IP helper structure wrappers, which read native structures out of unmanaged memory.
 * Each wrapper either allocates and owns its buffer or acts as a view over memory owned by another
 * wrapper. The paired `Read*` helpers create such views. The `int position` overloads are for
 * structures embedded inline at an offset, and the `IntPtr` overloads are for structures reached
 * through a pointer field. Views are created with dispose set to false, so only the object that
 * allocated the buffer frees it.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Net;

namespace nsoftware.Sys.Internal.Private
{
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class IPHlpApiStructBase : StructBase
	{
		/// <summary>
		/// Maximum length of the host name (without the terminating zero byte).
		/// </summary>
		public const int MAX_HOSTNAME_LEN = 128;
		/// <summary>
		/// Maximum length of the domain name (without the terminating zero byte).
		/// </summary>
		public const int MAX_DOMAIN_NAME_LEN = 128;
		/// <summary>
		/// Maximum length of the scope ID field in the FIXED_INFO structure (without the terminating zero byte).
		/// </summary>
		public const int MAX_SCOPE_ID_LEN = 256;
		
		/// <summary>
		/// maximum length of the adapter name
		/// </summary>
		public const int MAX_ADAPTER_NAME_LENGTH = 256;

		/// <summary>
		/// maximum length of the adapter hardware address
		/// </summary>
		public const int MAX_ADAPTER_ADDRESS_LENGTH = 8;
		/// <summary>
		/// maximum length of the adapter description string
		/// </summary>
		public const int MAX_ADAPTER_DESCRIPTION_LENGTH = 128;
		/// <summary>
		/// Default number of entities.
		/// </summary>
		public const int DEFAULT_MINIMUM_ENTITIES = 32;
		
		/// <summary>
		/// The parameterless form allocates, so the new object owns its buffer and frees it on
		/// `Dispose`.
		/// </summary>
		public IPHlpApiStructBase() : this(true) {}

        protected Boolean shouldDispose = false;
		/// <summary>
		/// `base(false,true)` allocates `Size` bytes without rounding the size up to 4 and reads
		/// strings as one-byte ANSI characters.
		/// </summary>
		public IPHlpApiStructBase(bool dispose) : base(false,true)
		{
			shouldDispose = dispose;
		}
		/// <summary>
		/// Wrapping an existing pointer defaults to a non-owning view, because the memory belongs
		/// to another object.
		/// </summary>
		public IPHlpApiStructBase(IntPtr ptr) : this(false,ptr)
		{
		}
		/// <summary>
		/// No allocation happens here; `ptr` is used as is.
		/// </summary>
		public IPHlpApiStructBase(bool dispose, IntPtr ptr) : base(false,true,ptr)
		{
			shouldDispose = dispose;
		}

		/// <summary>
		/// The `StructBase` finalizer also calls this method, so a non-owning view never frees its
		/// parent's buffer, whether disposed explicitly or by collection.
		/// </summary>
		public override void Dispose()
		{
			if(shouldDispose)
			{
				base.Dispose();
			}
		}
		/// <summary>
		/// `ReadStruct` throws if `position` plus the inner structure's size goes past this
		/// object's declared `Size`. Otherwise it returns the address of the inline structure. The
		/// view shares this object's memory, so it must not outlive this object.
		/// </summary>
		protected IP_ADAPTER_INFO ReadAdapterInfo(int position)
		{
			return ReadAdapterInfo(ReadStruct(position,IP_ADAPTER_INFO.structSize));
		}
		/// <summary>
		/// A zero pointer marks the end of a native linked list. It becomes null, so callers can
		/// walk `Next` until they get null.
		/// </summary>
		protected IP_ADAPTER_INFO ReadAdapterInfo(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADAPTER_INFO(false, ptr);
		}
		
		protected IP_ADDR_STRING ReadAddrString(int position)
		{
			return ReadAddrString(ReadStruct(position,IP_ADDR_STRING.structSize));
		}
		protected IP_ADDR_STRING ReadAddrString(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADDR_STRING(false, ptr);
		}
		
		protected IP_ADDRESS_STRING ReadAddressString(int position)
		{
			return ReadAddressString(ReadStruct(position,IP_ADDRESS_STRING.structSize));
		}
		protected IP_ADDRESS_STRING ReadAddressString(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADDRESS_STRING(false, ptr);
		}
		
		protected IP_ADAPTER_ADDRESSES ReadAdapterAddresses(int position)
		{
			return ReadAdapterAddresses(ReadStruct(position,IP_ADAPTER_ADDRESSES.structSize));
		}
		protected IP_ADAPTER_ADDRESSES ReadAdapterAddresses(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADAPTER_ADDRESSES(false, ptr);
		}
		
		protected PIP_ADAPTER_UNICAST_ADDRESS ReadAdapterUnicastAddress(int position)
		{
			return ReadAdapterUnicastAddress(ReadStruct(position,PIP_ADAPTER_UNICAST_ADDRESS.structSize));
		}
		protected PIP_ADAPTER_UNICAST_ADDRESS ReadAdapterUnicastAddress(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new PIP_ADAPTER_UNICAST_ADDRESS(false, ptr);
		}
		
		protected PIP_ADAPTER_ANYCAST_ADDRESS ReadAdapterAnycastAddress(int position)
		{
			return ReadAdapterAnycastAddress(ReadStruct(position,PIP_ADAPTER_ANYCAST_ADDRESS.structSize));
		}
		protected PIP_ADAPTER_ANYCAST_ADDRESS ReadAdapterAnycastAddress(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new PIP_ADAPTER_ANYCAST_ADDRESS(false, ptr);
		}
		
		protected PIP_ADAPTER_MULTICAST_ADDRESS ReadAdapterMulticastAddress(int position)
		{
			return ReadAdapterMulticastAddress(ReadStruct(position,PIP_ADAPTER_MULTICAST_ADDRESS.structSize));
		}
		protected PIP_ADAPTER_MULTICAST_ADDRESS ReadAdapterMulticastAddress(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new PIP_ADAPTER_MULTICAST_ADDRESS(false, ptr);
		}
		
		protected PIP_ADAPTER_DNS_SERVER_ADDRESS ReadAdapterDnsServerAddress(int position)
		{
			return ReadAdapterDnsServerAddress(ReadStruct(position,PIP_ADAPTER_DNS_SERVER_ADDRESS.structSize));
		}
		protected PIP_ADAPTER_DNS_SERVER_ADDRESS ReadAdapterDnsServerAddress(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new PIP_ADAPTER_DNS_SERVER_ADDRESS(false, ptr);
		}
		
		protected IP_ADAPTER_PREFIX ReadAdapterPrefix(int position)
		{
			return ReadAdapterPrefix(ReadStruct(position,IP_ADAPTER_PREFIX.structSize));
		}
		protected IP_ADAPTER_PREFIX ReadAdapterPrefix(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADAPTER_PREFIX(false, ptr);
		}
		
		protected IP_ADAPTER_DNS_SUFFIX ReadAdapterDnsSuffix(int position)
		{
			return ReadAdapterDnsSuffix(ReadStruct(position,IP_ADAPTER_DNS_SUFFIX.structSize));
		}
		protected IP_ADAPTER_DNS_SUFFIX ReadAdapterDnsSuffix(IntPtr ptr)
		{
			if(ptr == IntPtr.Zero) return null;
			return new IP_ADAPTER_DNS_SUFFIX(false, ptr);
		}
		
		/// <summary>
		/// Reads a pair of a pointer followed by an Int32 byte length at `position`. A zero pointer
		/// gives null. The raw address is copied out of the socket address it points to. For an
		/// IPv4 address of 16 bytes, the copy starts at byte 4 and takes 16 - 12 = 4 bytes. For an
		/// IPv6 address of 28 bytes, it starts at byte 8 and takes 28 - 12 = 16 bytes. Any other
		/// family value gives null.
		/// </summary>
		protected IPAddress ReadSocketAddress(int position)
		{
			IntPtr ptr = ReadIntPtr(position);
			if(ptr == IntPtr.Zero) return null;
			int length = ReadInt32(position + PTR_SIZE);
			int family = Marshal.ReadInt32(ptr);
			
			//handle ipv4
			if( family == 0x2 )
			{
				return new IPAddress(ReadBString(new IntPtr(ptr.ToInt64() + 4), length - 12));
			}
			
			//handle ipv6
			else if( family == 0x17 )
			{
				return new IPAddress(ReadBString(new IntPtr(ptr.ToInt64() + 8), length - 12));
			}
			
			return null;
		}
	}

}

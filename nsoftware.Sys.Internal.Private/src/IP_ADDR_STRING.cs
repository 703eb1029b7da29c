/*
 * Wraps one node of a linked list of address and mask strings. The node is a `Next` pointer, two
 * inline 16-byte string fields and a pointer-sized context, which is 48 bytes with 8-byte pointers
 * and 40 with 4-byte pointers.
 */
using System;
using System.ComponentModel;

namespace nsoftware.Sys.Internal.Private
{
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class IP_ADDR_STRING : IPHlpApiStructBase
	{
		protected override int Size
		{
			get { return structSize; }
		}
		
		public static int posNext = 0;
		public static int posIpAddress = posNext + PTR_SIZE;	// IP_ADDRESS_STRING
		public static int posIpMask = posIpAddress + IP_ADDRESS_STRING.structSize;	// IP_ADDRESS_STRING
		public static int posContext = posIpMask + IP_ADDRESS_STRING.structSize;

		public static int structSize = posContext + PTR_SIZE;

		public IP_ADDR_STRING(bool dispose, IntPtr ptr) :  base(dispose, ptr)
		{
		}
		/// <summary>
		/// Following `Next` gives another non-owning view; the end of the list is null.
		/// </summary>
		public IP_ADDR_STRING Next
		{
			get { return ReadAddrString(ReadIntPtr(posNext)); }
		}
		public IP_ADDRESS_STRING IpAddress
		{
			get { return ReadAddressString(posIpAddress);}
		}
		public IP_ADDRESS_STRING IpMask
		{
			get { return ReadAddressString(posIpMask);}
		}
			
		public long Context
		{
			// The context is assembled little-endian from `PTR_SIZE` bytes.
			get { return ReadLong(posContext,PTR_SIZE); }
		}
	}
}

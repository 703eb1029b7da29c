/*
 * Queries the IP helper settings for one adapter by index into an owned buffer. The same
 * grow-and-retry-once pattern as the adapter list is used. The properties then read two flags, a
 * pointer to the current DNS server and the inline head of the DNS server list.
 */
namespace nsoftware.Sys.Internal.Private
{
	public class IP_PER_ADAPTER_INFO : IPHlpApiStructBase
	{
		protected override int Size
		{
			get { return structSize; }
		}
		
		public static int posAutoconfigEnabled	= 0;
		public static int posAutoconfigActive	= posAutoconfigEnabled + 4;
		public static int posCurrentDnsServer	= posAutoconfigActive + 4;
		public static int posDnsServerList		= posCurrentDnsServer + PTR_SIZE;

		public static int structSize = posDnsServerList + IP_ADDR_STRING.structSize;
		
		/// <summary>
		/// On a buffer overflow the reported length replaces the buffer and the query runs once
		/// more. Any other nonzero result throws `CSystemException`.
		/// </summary>
		public IP_PER_ADAPTER_INFO(int index)
		{
			int length = structSize;
			
			int error = CIPHlpAPI.GetPerAdapterInfo(index, ptr, ref length);

			//throw away buffer and resize if insufficient memory
			if(error == CError.ERROR_BUFFER_OVERFLOW)
			{
				ReAlloc(length);
				error = CIPHlpAPI.GetPerAdapterInfo(index, ptr, ref length);
			}
			
			if(error != 0)
			{
				throw new CSystemException(error);
			}
		}
		public bool AutoconfigEnabled
		{
			get { return ReadInt32(posAutoconfigEnabled) != 0; }
		}
		public bool AutoconfigActive
		{
			get { return ReadInt32(posAutoconfigActive) != 0; }
		}
		/// <summary>
		/// A zero pointer here gives null, while `DnsServerList` always returns the inline first
		/// node.
		/// </summary>
		public IP_ADDR_STRING CurrentDnsServer
		{
			get { return ReadAddrString(ReadIntPtr(posCurrentDnsServer)); }
		}
		public IP_ADDR_STRING DnsServerList
		{
			get { return ReadAddrString(posDnsServerList); }
		}
	}
}

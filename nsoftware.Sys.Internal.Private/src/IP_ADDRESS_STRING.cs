/*
 * Wraps a fixed 16-byte inline character field that holds a dotted address or mask string.
 */
using System;
using System.ComponentModel;

namespace nsoftware.Sys.Internal.Private
{
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class IP_ADDRESS_STRING : IPHlpApiStructBase
	{
		protected override int Size
		{
			get { return structSize; }
		}

		public static int posStr = 0;
		
		public static int structSize = posStr + 16;	// char[16]
		

		public IP_ADDRESS_STRING(bool dispose, IntPtr ptr) :  base(dispose, ptr)
		{
		}
		public string Str
		{
			// Reads at most 16 bytes and stops at the first zero byte.
			get { return ReadCString(posStr,structSize - posStr); }
		}
	}
}

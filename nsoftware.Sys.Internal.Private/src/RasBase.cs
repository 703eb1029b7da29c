/*
 * Describes the byte layouts of RAS structures as static offsets over a buffer managed by
 * StructBase. Each field offset is the previous offset plus that field's width. Text fields are
 * sized in characters times CHAR_WIDTH plus one terminator. Structures with extra NT-only fields
 * compute both sizes, and structSize picks one once, from the OS platform, when the type
 * initializes.
 */
using System;
using System.ComponentModel;
using System.Security.Cryptography;

#pragma warning disable 1591

namespace nsoftware.Sys.Internal.Private
{
	#region RasBase
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RasBase : StructBase
	{
		/// <summary>
		/// The second base argument is true only on the Win32Windows platform family.
		/// </summary>
		public RasBase()
			:base(true, osPlatform  == PlatformID.Win32Windows)
		{
		}

		/// <summary>
		/// These limits are character counts scaled to bytes. For example, with a CHAR_WIDTH of 2,
		/// RAS_MaxEntryName is 512 bytes, and TERM adds 2 more for the terminator.
		/// </summary>
		protected static int RAS_MaxDeviceType =  16 * CHAR_WIDTH;
		protected static int RAS_MaxPhoneNumber =  128 * CHAR_WIDTH;
		protected static int RAS_MaxIpAddress =  15 * CHAR_WIDTH;
		protected static int RAS_MaxIpxAddress =  21 * CHAR_WIDTH;
		protected static int RAS_MaxEntryName =  256 * CHAR_WIDTH;
		protected static int RAS_MaxDeviceName =  128 * CHAR_WIDTH;
		protected static int RAS_MaxCallbackNumber =  128 * CHAR_WIDTH;
		protected static int RAS_MaxAreaCode =   10 * CHAR_WIDTH;
		protected static int RAS_MaxPadType =  32 * CHAR_WIDTH;
		protected static int RAS_MaxPath = 260 * CHAR_WIDTH;
		protected static int RAS_MaxX25Address =  200 * CHAR_WIDTH;
		protected static int RAS_MaxFacilities =  200 * CHAR_WIDTH;
		protected static int RAS_MaxUserData =  200 * CHAR_WIDTH;
		protected static int RAS_MaxReplyMessage = 1024 * CHAR_WIDTH;
		protected static int RAS_MaxDnsSuffix =      256 * CHAR_WIDTH;

		protected static int UNLEN = 256 * CHAR_WIDTH;
		protected static int PWLEN = 256 * CHAR_WIDTH;
		protected static int DNLEN = 15 * CHAR_WIDTH;
		protected static int TERM = CHAR_WIDTH;
	}
	#endregion

    #region RASEAPINFO
	[EditorBrowsable(EditorBrowsableState.Never)]
    public class RASEAPINFO : RasBase
    {
        public static int posSizeofEapInfo = 0;
        /// <summary>
        /// The second field, a pointer, starts after a 4-byte size padded to the pointer's alignment,
        /// and the struct ends one pointer later. That gives 8 bytes with 4-byte pointers and 16
        /// bytes with 8-byte pointers.
        /// </summary>
        public static int posPBEapInfo = posSizeofEapInfo + PTR_SIZE;

        /// <summary>
        /// The whole struct is two pointer widths, so RASDIALEXTENSIONS embeds it inline using this
        /// size.
        /// </summary>
        public static int structSize = posPBEapInfo + PTR_SIZE;

        protected override int Size
        {
            get { return structSize; }
        }

        public RASEAPINFO()
        {
        }
    }
    #endregion

	#region RASDIALEXTENSIONS
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASDIALEXTENSIONS : RasBase
	{
		/// <summary>
		/// With 4-byte pointers the offsets are 4, 8 and 12, so sizeWin98 is 16, posRasEapInfo is
		/// 20 and sizeWinNT is 28. With 8-byte pointers they are 4, 8 and 16, so sizeWin98 is 24,
		/// posRasEapInfo is 32 and sizeWinNT is 48.
		/// </summary>
		public static int posSize = 0;
		public static int posOptions = posSize + 4;
		public static int posHWNDParent = posOptions + 4;
		public static int posReserved = posHWNDParent + PTR_SIZE;
		public static int sizeWin98 = posReserved + PTR_SIZE;

		/// <summary>
		/// The NT-only fields start exactly where the Win98 layout ends, so both layouts share
		/// their leading fields.
		/// </summary>
		public static int posReserved1 = sizeWin98;
		public static int posRasEapInfo = posReserved1 + PTR_SIZE;
		public static int sizeWinNT = posRasEapInfo + RASEAPINFO.structSize;
		
		public static int structSize = (osPlatform == PlatformID.Win32NT) ? sizeWinNT : sizeWin98;

		protected override int Size
		{
			get { return structSize; }
		}

		/// <summary>
		/// Tells the base class that the structure's own size field sits at offset 0.
		/// </summary>
		protected override int posStructSize
		{
			get { return posSize; }
		}

        public RASDIALEXTENSIONS()
        {
        }

		// Dial Options
		public int dwfOptions
		{
			// Reads and writes the 4-byte options word directly at posOptions in the buffer.
			get {return ReadInt32(posOptions);}
			set {WriteInt32(posOptions, value);}
		}
	}
	#endregion

	#region RASDIALPARAMS
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class RASDIALPARAMS : RasBase
	{
		/// <summary>
		/// Each text field reserves its maximum plus TERM. With a CHAR_WIDTH of 1: entry name 4,
		/// phone 261, callback 390, user 519, password 776, domain 1033, and sizeWin98 1049.
		/// posCallbackId is then 1053, and sizeWinNT adds one pointer.
		/// </summary>
		public static int posSize = 0;
		public static int posEntryName =  posSize + 4;
		public static int posPhoneNumber =  posEntryName + RAS_MaxEntryName + TERM;
		public static int posCallbackNumber =  posPhoneNumber + RAS_MaxPhoneNumber + TERM;
		public static int posUserName =  posCallbackNumber + RAS_MaxCallbackNumber + TERM;
		public static int posPassword =  posUserName + UNLEN + TERM;
		public static int posDomain =  posPassword + PWLEN + TERM;
		public static int sizeWin98 =  posDomain + DNLEN + TERM;
		/// <summary>
		/// posSubEntry equals sizeWin98, so the NT build appends the sub-entry and callback id
		/// after the shared fields.
		/// </summary>
		public static int posSubEntry = posDomain + DNLEN + TERM;
		public static int posCallbackId =  posSubEntry + 4;
		public static int sizeWinNT =  posCallbackId + PTR_SIZE;
		
		public static int structSize = (osPlatform == PlatformID.Win32NT) ? sizeWinNT : sizeWin98;

		protected override int Size
		{
			get { return structSize; }
		}

		protected override int posStructSize
		{
			get { return posSize; }
		}

        public RASDIALPARAMS()
        {
        }

		// EntryName
		public string szEntryName
		{
			// Each accessor passes its field's byte limit without the terminator, leaving the TERM
			// bytes after it reserved.
			get {return ReadCString(posEntryName, RAS_MaxEntryName);}
			set {WriteCString(posEntryName, value, RAS_MaxEntryName);}
		}

		// Phone number to dial
		public string szPhoneNumber
		{
			get {return ReadCString(posPhoneNumber, RAS_MaxPhoneNumber);}
			set {WriteCString(posPhoneNumber, value, RAS_MaxPhoneNumber);}
		}

		// Callback number
		public string szCallbackNumber
		{
			get {return ReadCString(posCallbackNumber, RAS_MaxCallbackNumber);}
			set {WriteCString(posCallbackNumber, value, RAS_MaxCallbackNumber);}
		}

		// Entry name's user name
		public string szUserName
		{
			get {return ReadCString(posUserName, UNLEN);}
			set {WriteCString(posUserName, value, UNLEN);}
		}

		// Entry name's password
		public string szPassword
		{
			get {return ReadCString(posPassword, PWLEN);}
			set {WriteCString(posPassword, value, PWLEN);}
		}

		// Entry name's domain
		public string szDomain
		{
			get {return ReadCString(posDomain, DNLEN);}
			set {WriteCString(posDomain, value, DNLEN);}
		}
	}
	#endregion
}

/*
 * Picks the ICMP echo entry points for the running Windows platform and forwards calls to them.
 * The same three native functions are imported twice, once from the "icmp" library for Win32NT and
 * once from "iphlpapi" for WinCE. The public wrappers check `Environment.OSVersion.Platform` on
 * every call and choose the matching import. Any other platform throws `SystemException`. The
 * expected order is create a handle, send echoes with it, then close it.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace nsoftware.Sys.Internal.Private
{
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public sealed class CICMPDLL
	{
		#region IcmpCreateFile

		/// <summary>
		/// Both imports can be declared side by side because a P/Invoke target is resolved on its
		/// first call, so the library for the other platform is never loaded.
		/// </summary>
		[DllImport (ICMPDLL_NT, EntryPoint="IcmpCreateFile")]
		static extern IntPtr IcmpCreateFileNT();

		[DllImport (IPHLPAPI_CE, EntryPoint="IcmpCreateFile")]
		static extern IntPtr IcmpCreateFileCE();

		#endregion

		#region IcmpCloseHandle

		[DllImport (ICMPDLL_NT, EntryPoint="IcmpCloseHandle")]
		static extern bool IcmpCloseHandleNT(IntPtr handle);
		
		[DllImport (IPHLPAPI_CE, EntryPoint="IcmpCloseHandle")]
		static extern bool IcmpCloseHandleCE(IntPtr handle);
		
		#endregion

		#region IcmpSendEcho

		[DllImport (ICMPDLL_NT, EntryPoint="IcmpSendEcho")]
		static extern int IcmpSendEchoNT(IntPtr handle, Int32 destAddress, Byte[] requestData, Int16 requestSize, ref ip_option_information options, IntPtr replyBuffer, Int32 replySize, Int32 timeout);
		
		[DllImport (IPHLPAPI_CE, EntryPoint="IcmpSendEcho")]
		static extern int IcmpSendEchoCE(IntPtr handle, Int32 destAddress, Byte[] requestData, Int16 requestSize, ref ip_option_information options, IntPtr replyBuffer, Int32 replySize, Int32 timeout);
		
		#endregion

		/// <summary>
		/// Library names without an extension; the runtime's DLL search supplies the rest.
		/// </summary>
		const string ICMPDLL_NT = "icmp";
		const string IPHLPAPI_CE = "iphlpapi";

		/// <summary>
		/// Every other platform ID ends in the default branch, and its message includes the full OS
		/// version string.
		/// </summary>
		public static IntPtr IcmpCreateFile()
		{
			switch (Environment.OSVersion.Platform)
			{
				case PlatformID.Win32NT    : return IcmpCreateFileNT();
				case PlatformID.WinCE      : return IcmpCreateFileCE();
				default: string s = String.Format("IcmpCreateFile not supported on current operating system ({0}).", Environment.OSVersion.ToString());
						 throw new SystemException(s);
			}
		}
		public static bool IcmpCloseHandle(IntPtr handle)
		{
			switch (Environment.OSVersion.Platform)
			{
				case PlatformID.Win32NT    : return IcmpCloseHandleNT(handle);
				case PlatformID.WinCE      : return IcmpCloseHandleCE(handle);
				default: string s = String.Format("IcmpCloseHandle not supported on current operating system ({0}).", Environment.OSVersion.ToString());
						 throw new SystemException(s);
			}
		}
		/// <summary>
		/// All arguments pass through unchanged; `options` is passed by reference, so the native
		/// side can update the caller's structure.
		/// </summary>
		public static Int32 IcmpSendEcho(IntPtr handle, Int32 destAddress, Byte[] requestData, Int16 requestSize, ref ip_option_information options, IntPtr replyBuffer, Int32 replySize, Int32 timeout)
		{
			switch (Environment.OSVersion.Platform)
			{
				case PlatformID.Win32NT    : return IcmpSendEchoNT(handle, destAddress, requestData, requestSize, ref options, replyBuffer, replySize, timeout);
				case PlatformID.WinCE      : return IcmpSendEchoCE(handle, destAddress, requestData, requestSize, ref options, replyBuffer, replySize, timeout);
				default: string s = String.Format("IcmpSendEcho not supported on current operating system ({0}).", Environment.OSVersion.ToString());
						 throw new SystemException(s);
			}
		}
	}
}

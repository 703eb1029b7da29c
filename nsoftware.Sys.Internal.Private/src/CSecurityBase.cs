/*
 * Collects SSPI status codes, credential-use flags, buffer types and attribute ids, and for each
 * SSPI entry point declares one delegate type, one internal static delegate field and two or three
 * platform-specific imports. The static constructor runs once, before any static member of the
 * type is first used, and points each field at the import chosen by
 * Environment.OSVersion.Platform. Subclasses such as CNTLM never name a DLL; they call through
 * these fields with Invoke and check the returned int status against the constants here.
 */
using System;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace nsoftware.Sys.Internal.Private
{
	#region CSecurityBase
	/// <summary>
	/// Holds SSPI status codes and buffer constants, and binds a set of SSPI entry-point delegates
	/// to the DLL that suits the running platform. Callers invoke the delegates, never the raw
	/// imports.
	/// </summary>
	[System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
	public class CSecurityBase : CInteropBase
	{
		//Constants		
		internal const uint SEC_E_OK                   = 0x00000000;
		/// <summary>
		/// SEC_E_INCOMPLETE_MESSAGE, CONTEXT_EXPIRED, WRONG_PRINCIPAL and INCOMPLETE_CREDENTIALS
		/// have the high bit set, so an int status holding one of them is negative, which is the
		/// test CNTLM uses for failure.
		/// </summary>
		internal const uint SEC_E_INCOMPLETE_MESSAGE   = 0x80090318;
		internal const uint SEC_E_CONTEXT_EXPIRED      = 0x80090317;
		internal const uint SEC_E_WRONG_PRINCIPAL      = 0x80090322;
		internal const uint SEC_E_INTERNAL_ERROR       = 0x00000543;
		internal const uint SEC_E_INCOMPLETE_CREDENTIALS = 0x80090320;

		/// <summary>
		/// Values for the usage argument of AcquireCredentialsHandle; BOTH is the bitwise union, 1
		/// | 2 = 3. CNTLM acquires with OUTBOUND only.
		/// </summary>
		internal const int SECPKG_CRED_INBOUND  = 0x00000001;
		internal const int SECPKG_CRED_OUTBOUND = 0x00000002;
		internal const int SECPKG_CRED_BOTH     = 0x00000003;

		/// <summary>
		/// SECBUFFER_VERSION goes in SecBufferDesc.ulVersion while the other SECBUFFER constants go
		/// in SecBuffer.BufferType, so the shared value 0 does not clash.
		/// </summary>
		internal const int SECBUFFER_VERSION       = 0;
		internal const int SECBUFFER_EMPTY         = 0;
		internal const int SECBUFFER_DATA          = 1;
		internal const int SECBUFFER_TOKEN         = 2;
		internal const int SECBUFFER_EXTRA         =  5;
		internal const int SECBUFFER_STREAM_TRAILER= 6;
		internal const int SECBUFFER_STREAM_HEADER = 7;

		/// <summary>
		/// Passed as the endianness argument of InitializeSecurityContext and AcceptSecurityContext
		/// to request native byte order.
		/// </summary>
		internal const int SECURITY_NATIVE_DREP  = 0x00000010;

		/// <summary>
		/// SEC_I_* values have the high bit clear, so they are success codes. Callers test status
		/// &lt; 0 to detect failure and compare against these values to see whether more exchange
		/// is needed.
		/// </summary>
		internal const uint SEC_I_CONTINUE_NEEDED				 = 0x00090312; // success - need continue
		internal const uint SEC_I_INCOMPLETE_CREDENTIALS		 = 0x00090320; // partial success; server requested client cert
		/// <summary>
		/// Each SEC_I code shares its low bits with a failure code: 0x00090317 differs from
		/// SEC_E_CONTEXT_EXPIRED 0x80090317 only in the high byte, so comparisons must use the
		/// whole value.
		/// </summary>
		internal const uint SEC_I_CONTEXT_EXPIRED				 = 0x00090317; // the context has expired
		internal const uint SEC_I_RENEGOTIATE					 = 0x00090321; // tls renegotiate requested

		//New for the querycontext
		internal const Int32 SECPKG_ATTR_SIZES = 0;
		/// <summary>
		/// Ids for the ulAttribute argument of QueryContextAttributes; each one fixes the shape of
		/// the memory the void* argument must point to.
		/// </summary>
		internal const Int32 SECPKG_ATTR_NAMES = 1;
		internal const Int32 SECPKG_ATTR_LIFESPAN = 2;
		internal const Int32 SECPKG_ATTR_STREAM_SIZES = 4;
		internal const Int32 SECPKG_ATTR_KEY_INFO = 5;
		internal const Int32 SECPKG_ATTR_AUTHORITY = 6;
		internal const Int32 SECPKG_ATTR_PROTO_INFO = 7;
		internal const Int32 SECPKG_ATTR_NATIVE_NAMES = 13;

		//platform specific imports and discovery
		internal const string CRYPT32_DLL = "crypt32.dll";
		internal const string SCHANNEL_DLL    = "schannel.dll";
		internal const string SECURITY_DLL    = "security.dll";
		internal const string ADVAPI32_DLL    = "advapi32.dll";
		/// <summary>
		/// secur32 is named only by the WinCE imports below.
		/// </summary>
		internal const string CE_SECUR32_DLL  = "secur32.dll";
		internal const string CE_COREDLL      = "coredll.dll";

		//AcceptSecurityContext
		[DllImport(CE_SECUR32_DLL, EntryPoint = "AcceptSecurityContext")]
		private static extern unsafe int AcceptSecurityContextCE(SecHandle credentialHandle, SecHandle context, SecBufferDesc* inputBuffer, uint dwSSPIFlags, uint endianness, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		/// <summary>
		/// All three AcceptSecurityContext imports share this exact signature, which is what lets
		/// the static constructor bind any of them to one delegate field.
		/// </summary>
		internal unsafe delegate int AcceptSecurityContextDelegate(SecHandle credentialHandle, SecHandle context, SecBufferDesc* inputBuffer, uint dwSSPIFlags, uint endianness, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		[DllImport(SCHANNEL_DLL, EntryPoint = "AcceptSecurityContext")]
		private static extern unsafe int AcceptSecurityContext9X(SecHandle credentialHandle, SecHandle context, SecBufferDesc* inputBuffer, uint dwSSPIFlags, uint endianness, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		[DllImport(SCHANNEL_DLL, EntryPoint = "AcceptSecurityContext")]
		private static extern unsafe int AcceptSecurityContextNT(SecHandle credentialHandle, SecHandle context, SecBufferDesc* inputBuffer, uint dwSSPIFlags, uint endianness, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		/// <summary>
		/// Set only by the static constructor. It stays null until this type is first touched.
		/// </summary>
		internal static AcceptSecurityContextDelegate AcceptSecurityContext = null;
		
		//AcquireCredentialsHandle
		[DllImport(CE_SECUR32_DLL, EntryPoint = "AcquireCredentialsHandle", CharSet=CharSet.Unicode)]
		private static extern unsafe int AcquireCredentialsHandleCE(string principal, string moduleName, int usage, void* logonID, void* authdata, uint keyCallback, uint keyArgument, SecHandle handle, void* timestamp);
		/// <summary>
		/// Unsafe because logonID, authdata and timestamp are raw pointers; CNTLM passes a pinned
		/// SEC_WINNT_AUTH_IDENTITY as authdata, or null when it has neither user nor password.
		/// </summary>
		internal unsafe delegate int AcquireCredentialsHandleDelegate(string principal, string moduleName, int usage, void* logonID, void* authdata, uint keyCallback, uint keyArgument, SecHandle handle, void* timestamp);
		/// <summary>
		/// CharSet.Auto marshals strings as ANSI on 9x and Unicode on NT, which matches the
		/// identity flags CNTLM takes from Marshal.SystemDefaultCharSize; the WinCE import fixes
		/// Unicode instead.
		/// </summary>
		[DllImport(SCHANNEL_DLL, EntryPoint = "AcquireCredentialsHandle", CharSet= CharSet.Auto)]		
		private static extern unsafe int AcquireCredentialsHandle9X(string principal, string moduleName, int usage, void* logonID, void* authdata, uint keyCallback, uint keyArgument, SecHandle handle, void* timestamp);
		[DllImport(SECURITY_DLL, EntryPoint = "AcquireCredentialsHandle", CharSet= CharSet.Auto)]
		private static extern unsafe int AcquireCredentialsHandleNT(string principal, string moduleName, int usage, void* logonID, void* authdata, uint keyCallback, uint keyArgument, SecHandle handle, void* timestamp);
		/// <summary>
		/// CNTLM calls this with a fresh SecHandle, which receives the new credentials, and throws
		/// on any non-zero status.
		/// </summary>
		internal static AcquireCredentialsHandleDelegate AcquireCredentialsHandle = null;
		
		//FreeCredentialsHandle
		[DllImport(CE_SECUR32_DLL, EntryPoint = "FreeCredentialsHandle")]
		private static extern int FreeCredentialsHandleCE(SecHandle handle);
		/// <summary>
		/// Pairs with AcquireCredentialsHandle; CNTLM frees only a non-null handle and, in
		/// FreeHandles, nulls its field afterwards so the same handle is not freed twice there.
		/// </summary>
		internal delegate int FreeCredentialsHandleDelegate(SecHandle handle);
		[DllImport(SCHANNEL_DLL, EntryPoint = "FreeCredentialsHandle")]
		private static extern int FreeCredentialsHandle9X(SecHandle handle);
		[DllImport(SECURITY_DLL, EntryPoint = "FreeCredentialsHandle")]
		private static extern int FreeCredentialsHandleNT(SecHandle handle);
		internal static FreeCredentialsHandleDelegate FreeCredentialsHandle = null;

		//DeleteSecurityContext
		[DllImport(CE_SECUR32_DLL, EntryPoint = "DeleteSecurityContext")]
		private static extern int DeleteSecurityContextCE(SecHandle context);
		/// <summary>
		/// CNTLM calls this before starting each new exchange and again when its handles are freed,
		/// so every call ends the context of one exchange.
		/// </summary>
		internal delegate int DeleteSecurityContextDelegate(SecHandle context);
		[DllImport(SCHANNEL_DLL, EntryPoint = "DeleteSecurityContext")]
		private static extern int DeleteSecurityContext9X(SecHandle context);
		[DllImport(SECURITY_DLL, EntryPoint = "DeleteSecurityContext")]
		private static extern int DeleteSecurityContextNT(SecHandle context);
		internal static DeleteSecurityContextDelegate DeleteSecurityContext = null;
		
		//FreeContextBufferBuffer
		[DllImport(SECURITY_DLL, EntryPoint = "FreeContextBuffer")]
		private static extern unsafe int FreeContextBufferNT(void* contextBuffer);
		[DllImport(CE_SECUR32_DLL, EntryPoint = "FreeContextBuffer")]
		private static extern unsafe int FreeContextBufferCE(void* contextBuffer);
		[DllImport(SCHANNEL_DLL, EntryPoint = "FreeContextBuffer")]
		private static extern unsafe int FreeContextBuffer9X(void* contextBuffer);
		/// <summary>
		/// Releases memory that the security package allocated and handed back through a pointer,
		/// so its single argument is a raw void*.
		/// </summary>
		internal unsafe delegate int FreeContextBufferDelegate(void* contextBuffer);
		internal static FreeContextBufferDelegate FreeContextBuffer = null;

		//InitializeSecurityContext
		[DllImport(CE_SECUR32_DLL, EntryPoint = "InitializeSecurityContext", CharSet= CharSet.Auto)]
		private static extern unsafe int InitializeSecurityContextCE(SecHandle credentialHandle, SecHandle context, string targetName, uint requirements, uint reservedI, uint endianness, SecBufferDesc* inputBuffer, uint reservedII, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		/// <summary>
		/// For a first token CNTLM passes null for context and inputBuffer, receives the new
		/// context in newContext, and uses the remote host as targetName.
		/// </summary>
		internal unsafe delegate int InitializeSecurityContextDelegate(SecHandle credentialHandle, SecHandle context, string targetName, uint requirements, uint reservedI, uint endianness, SecBufferDesc* inputBuffer, uint reservedII, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		[DllImport(SCHANNEL_DLL, EntryPoint = "InitializeSecurityContext", CharSet= CharSet.Auto)]
		private static extern unsafe int InitializeSecurityContext9X(SecHandle credentialHandle, SecHandle context, string targetName, uint requirements, uint reservedI, uint endianness, SecBufferDesc* inputBuffer, uint reservedII, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		[DllImport(SECURITY_DLL, EntryPoint = "InitializeSecurityContext", CharSet= CharSet.Auto)]
		private static extern unsafe int InitializeSecurityContextNT(SecHandle credentialHandle, SecHandle context, string targetName, uint requirements, uint reservedI, uint endianness, SecBufferDesc* inputBuffer, uint reservedII, SecHandle newContext, SecBufferDesc* outputBuffer, ref uint attributes, ref ulong timestamp);
		internal static InitializeSecurityContextDelegate InitializeSecurityContext = null;

		//QueryContextAttributes
		[DllImport(SECURITY_DLL, EntryPoint = "QueryContextAttributes")]
		private static extern unsafe int QueryContextAttributesNT(SecHandle ContextHandle, uint ulAttribute, void* name);
		[DllImport(CE_SECUR32_DLL, EntryPoint = "QueryContextAttributes")]
		private static extern unsafe int QueryContextAttributesCE(SecHandle ContextHandle, uint ulAttribute, void* name);
		[DllImport(SCHANNEL_DLL, EntryPoint = "QueryContextAttributes")]
		private static extern unsafe int QueryContextAttributes9X(SecHandle ContextHandle, uint ulAttribute, void* name);
		/// <summary>
		/// ulAttribute takes one of the SECPKG_ATTR_* ids above, and name points to caller memory
		/// laid out for that id.
		/// </summary>
		internal unsafe delegate int QueryContextAttributesDelegate(SecHandle ContextHandle, uint ulAttribute, void* name);
		internal static QueryContextAttributesDelegate QueryContextAttributes = null;

		/// <summary>
		/// Resets each delegate to null first, so the += below produces a delegate with exactly one
		/// target. If the constructor ran with a non-null delegate, a second target would be
		/// chained, and every call would invoke both imports.
		/// </summary>
		static unsafe CSecurityBase()
		{
			AcceptSecurityContext       = null;
			AcquireCredentialsHandle    = null;
			FreeCredentialsHandle       = null;
			DeleteSecurityContext       = null;
			// FreeContextBuffer and QueryContextAttributes are set with plain = in every case
			// below, so only the fields joined with += depend on this reset.
			FreeContextBuffer           = null;
			InitializeSecurityContext   = null;
			QueryContextAttributes		= null;

			// WinCE uses secur32 and the 9x family uses schannel. NT and any unrecognised platform
			// fall through to security.dll, except for AcceptSecurityContext, which is always
			// imported from schannel.
			switch(Environment.OSVersion.Platform)
			{
				// The platform is read once here, so the binding holds for the life of the process
				// unless a field is reassigned later.
				case PlatformID.WinCE:
					AcceptSecurityContext       += AcceptSecurityContextCE;
					AcquireCredentialsHandle    += AcquireCredentialsHandleCE;
					FreeCredentialsHandle       += FreeCredentialsHandleCE;
					DeleteSecurityContext       += DeleteSecurityContextCE;
					FreeContextBuffer            = FreeContextBufferCE;
					InitializeSecurityContext   += InitializeSecurityContextCE;
					QueryContextAttributes		 = QueryContextAttributesCE;					
					break;
				// Win32Windows is the 9x family; RasBase uses the same test to pick its 9x struct
				// layouts.
				case PlatformID.Win32Windows:
					AcceptSecurityContext       += AcceptSecurityContext9X;
					AcquireCredentialsHandle    += AcquireCredentialsHandle9X;
					FreeCredentialsHandle       += FreeCredentialsHandle9X;
					DeleteSecurityContext       += DeleteSecurityContext9X;
					FreeContextBuffer            = FreeContextBuffer9X;
					InitializeSecurityContext   += InitializeSecurityContext9X;
					QueryContextAttributes		 = QueryContextAttributes9X;
					break;
				// Any platform not matched above also lands here and binds the NT imports;
				// DllImport resolves a DLL at its first call, so a missing DLL raises its error at
				// that call, not in this constructor.
				case PlatformID.Win32NT:
				default:
					AcceptSecurityContext       += AcceptSecurityContextNT;
					AcquireCredentialsHandle    += AcquireCredentialsHandleNT;
					FreeCredentialsHandle       += FreeCredentialsHandleNT;
					DeleteSecurityContext       += DeleteSecurityContextNT;
					FreeContextBuffer            = FreeContextBufferNT;
					InitializeSecurityContext   += InitializeSecurityContextNT;
					QueryContextAttributes		 = QueryContextAttributesNT;
					break;
			}
		}
	}
	#endregion
}

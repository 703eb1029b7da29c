/*
 * Wraps an SSPI client exchange for a given package name. Credentials are acquired lazily and
 * cached with the auth, user, domain and password that produced them. Each call to the public
 * GetAuthenticationToken reacquires credentials only when one of those values changes. An empty
 * input token starts a new context through InitializeSecurityContext. Dispose releases both native
 * handles.
 */
using System;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace nsoftware.Sys.Internal.Private
{
	#region CNTLM
	[System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
	public partial class CNTLM : CSecurityBase
	{
		private bool serverSide;

		//authentication fields
		private string auth;
		private string user;
		private string domain;
		private string password;

		//internal variables
		private SEC_WINNT_AUTH_IDENTITY identity;
		/// <summary>
		/// Fixed 1024-byte output area reused by every call. Access is guarded by lock(this).
		/// </summary>
		private byte[] buffer = new byte[1024];
		/// <summary>
		/// Both handles stay null until AcquireNewCredentials runs, and FreeHandles sets them back
		/// to null.
		/// </summary>
		private SecHandle credentials = null;
		private SecHandle securityContext = null;

		//constructor/destructor
		public CNTLM(bool serverSide)
		{
			this.serverSide = serverSide;
		}

		public override void Dispose()
		{
			FreeHandles();
			// Suppressing finalization stops the base finalizer from calling Dispose a second
			// time.
			GC.SuppressFinalize(this);
		}

		private void AllocateHandles()
		{
			// An existing handle is released before being replaced, so reacquiring does not leave
			// the old native handle open.
			if(credentials != null) FreeCredentialsHandle.Invoke(credentials);
			credentials = new SecHandle();

			if(securityContext != null) DeleteSecurityContext.Invoke(securityContext);
			securityContext = new SecHandle();
		}

		private void FreeHandles()
		{
			if(credentials != null)
			{
				FreeCredentialsHandle.Invoke(credentials);
				credentials = null;
			}
			if(securityContext != null)
			{
				DeleteSecurityContext.Invoke(securityContext);
				securityContext = null;
			}
		}

		public byte[] GetAuthenticationToken(string auth, string user, string domain, string password, string remoteHost, byte[] inputAuthenticationToken)
		{
			//extract domain from username when the username contains one
			{
				// A user given as "CORP\alice" becomes domain "CORP" and user "alice". A leading
				// backslash (index 0) is not split, and the domain argument is kept.
				int index = user.IndexOf(@"\");
				if(index > 0)
				{
					domain = user.Substring(0,index);
					user   = user.Substring(index+1);
				}
			}

			//if some credential fields have changed then free current credentials and reacquire
			if(this.auth != auth || this.user != user || this.domain != domain || this.password != password)
			{
				FreeHandles();

				this.auth = auth;
				this.user = user;
				this.domain = domain;
				this.password = password;

				AcquireNewCredentials();
			} 

			// An empty input token begins a new exchange; otherwise the overload taking the input
			// token is used.
			return inputAuthenticationToken.Length == 0 ? GetAuthenticationToken(remoteHost) : GetAuthenticationToken(remoteHost, inputAuthenticationToken);
		}

		private unsafe void AcquireNewCredentials()
		{
			int       status = 0;
			ulong     expiry = 0;

			AllocateHandles();
			CSystem.ClearLastError();
			
			// With both user and password empty, a null identity is passed, so SSPI uses the
			// caller's current logon credentials.
			if(user.Length != 0 || password.Length != 0)
			{
				// The strings are pinned only inside this block, so the raw pointers in identity
				// are valid just for the acquire call.
				fixed(char* ptrUser = user, ptrDomain = domain, ptrPassword = password)
				{
					identity.user           = ptrUser;
					identity.domain         = ptrDomain;
					identity.password       = ptrPassword;
					identity.userLength     = user.Length;
					identity.domainLength   = domain.Length;
					identity.passwordLength = password.Length;
					// The flags take the platform character size: 2 marks the identity strings as
					// Unicode and 1 as ANSI.
					identity.flags          = System.Runtime.InteropServices.Marshal.SystemDefaultCharSize;
					fixed(SEC_WINNT_AUTH_IDENTITY* p = &identity) status = AcquireCredentialsHandle.Invoke(user, auth, SECPKG_CRED_OUTBOUND, null, p, 0x00000000, 0x00000000, credentials, &expiry);
				}
			}
			else 
			{
				status = AcquireCredentialsHandle.Invoke(null, auth, SECPKG_CRED_OUTBOUND, null, null, 0x00000000, 0x00000000, credentials, &expiry);
			}

			// Any nonzero status throws, with the status in 8-digit hex and its system message.
			if(status != 0)
			{
				string msg = String.Format("Could not acquire security credentials ({0:X8}): {1}", status, CSystem.FormatMessage(status));
				throw new SystemException(msg);
			}
		}

		/// <summary>
		/// Returns the first outgoing token, or null when the call succeeds without
		/// SEC_I_CONTINUE_NEEDED or writes no bytes. A negative status throws.
		/// </summary>
		private unsafe byte[] GetAuthenticationToken(string remoteHost)
		{			
			SecBufferDesc outputBufferDesc;
			SecBuffer	  outputBuffer;

			uint         requirements   = 0x00000000;
			uint         attributes     = 0x00000000;
			ulong        timestamp      = 0x00000000;

			byte[]       securityToken  = null;

			lock(this)
			{
				fixed(byte* ptrBuffer = buffer)
				{
					outputBuffer.pvBuffer   = ptrBuffer;
					outputBuffer.BufferType = SECBUFFER_TOKEN;
					// cbBuffer goes in as the capacity, and InitializeSecurityContext rewrites it
					// with the token length that sizes the copy below.
					outputBuffer.cbBuffer   = buffer.Length;

					outputBufferDesc.cBuffers  = 1;
					outputBufferDesc.pBuffers  = &outputBuffer;
					outputBufferDesc.ulVersion = SECBUFFER_VERSION;

					// A new exchange replaces the context of the last one, which is deleted first.
					DeleteSecurityContext.Invoke(securityContext);
					int status = InitializeSecurityContext.Invoke(credentials, null, remoteHost, requirements, 0x00000000, SECURITY_NATIVE_DREP, null, 0x00000000, securityContext, &outputBufferDesc, ref attributes, ref timestamp);
					if(status < 0)
					{
						string msg = String.Format("Could not initialize security context ({0:X8}): {1}", status, CSystem.FormatLastError());
						throw new SystemException(msg);
					}
					if((status == SEC_I_CONTINUE_NEEDED) && outputBuffer.cbBuffer != 0)
					{
						securityToken = new byte[outputBuffer.cbBuffer];
						Array.Copy(buffer, 0, securityToken, 0, securityToken.Length);
					}
				}
			}			
			return securityToken;
		}
	}
	#endregion
}

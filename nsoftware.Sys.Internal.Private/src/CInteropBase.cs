/*
 * Base for interop wrappers: its finalizer calls the virtual Dispose, which does nothing here, and
 * IsWin9x flags non-NT platforms.
 */
using System;
using System.ComponentModel;

#pragma warning disable 1591

namespace nsoftware.Sys.Internal.Private
{
	#region CInteropBase
	[EditorBrowsable(EditorBrowsableState.Never)]
	public class CInteropBase : IDisposable
	{
		protected static bool IsWin9x = (Environment.OSVersion.Platform != PlatformID.Win32NT);

	    ~CInteropBase() { Dispose(); }

	    public virtual void Dispose() { }
	}
	#endregion
}

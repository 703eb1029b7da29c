/*
 * Wraps a set of Windows kernel calls so that one managed API works on both desktop Windows and
 * Windows CE. Each wrapper reads Environment.OSVersion.Platform on every call. It then calls the
 * Kernel32 import on Win32NT or the coredll twin on WinCE, and throws SystemException on any other
 * platform. ByteArrayToPtr places managed bytes in a zero-filled native block from AllocHLocal,
 * and the caller must later release it with FreeHLocal. GetLastError supplies the code that
 * FormatMessage turns into text and that FreeHLocal puts into its exception.
 */
using System;
using System.Runtime.InteropServices;
using nsoftware.Sys.Internal.Private;

namespace nsoftware.Sys.Internal.Private {

  [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
  public sealed class CSystem {

    #region Native WIN32 and WINCE API constants

    /// <summary>
    /// Imports that name this library bind on desktop Windows, and their CE twins bind to the CE
    /// core library; P/Invoke resolves a library on first call, so the library absent on the
    /// running platform is never loaded while only its twin is called.
    /// </summary>
    private const string SYSDLL_NT = "Kernel32.dll";
    private const string COREDLL_CE = "coredll.dll";

    // flags for LocalAlloc function
    private const int	LMEM_FIXED	= 0x0000;
    private const int	LMEM_MOVEABLE	= 0x0002;
    private const int	LMEM_ZEROINIT	= 0x0040;
    /// <summary>
    /// Fixed, zero-initialised memory, so a new block reads as all zero bytes and the returned
    /// handle can be used directly as a pointer by Marshal.Copy.
    /// </summary>
    private const int	LPTR		= (LMEM_FIXED | LMEM_ZEROINIT);

    // flags for FormatMessage function
    private const int FORMAT_MESSAGE_ALLOCATE_BUFFER = 0x00000100;
    private const int FORMAT_MESSAGE_IGNORE_INSERTS  = 0x00000200;
    private const int FORMAT_MESSAGE_FROM_STRING     = 0x00000400;
    private const int FORMAT_MESSAGE_FROM_HMODULE    = 0x00000800;
    private const int FORMAT_MESSAGE_FROM_SYSTEM     = 0x00001000;
    private const int FORMAT_MESSAGE_ARGUMENT_ARRAY  = 0x00002000;
    private const int FORMAT_MESSAGE_MAX_WIDTH_MASK  = 0x000000FF;

    #endregion

    #region Native WIN32 and WINCE API imports

    /// <summary>
    /// Every native function is imported twice under the same entry point, once per library, and
    /// the wrappers below choose between the two.
    /// </summary>
    [DllImport(SYSDLL_NT, EntryPoint="LocalAlloc")]
    private extern static IntPtr LocalAllocNT(int uFlags, int uBytes);

    [DllImport(COREDLL_CE, EntryPoint="LocalAlloc")]
    private extern static IntPtr LocalAllocCE(int uFlags, int uBytes);

    [DllImport(SYSDLL_NT, EntryPoint="LocalFree")]
    private extern static IntPtr LocalFreeNT(IntPtr hMem);

    [DllImport(COREDLL_CE, EntryPoint="LocalFree")]
    private extern static IntPtr LocalFreeCE(IntPtr hMem);

    [DllImport(SYSDLL_NT, EntryPoint="QueryPerformanceCounter")]
    private extern static bool QueryPerformanceCounterNT(ref Int64 lpPerformanceCount);

    [DllImport(COREDLL_CE, EntryPoint="QueryPerformanceCounter")]
    private extern static bool QueryPerformanceCounterCE(ref Int64 lpPerformanceCount);

    [DllImport(SYSDLL_NT, EntryPoint="QueryPerformanceFrequency")]
    private extern static bool QueryPerformanceFrequencyNT(ref Int64 lpFrequency);

    [DllImport(COREDLL_CE, EntryPoint="QueryPerformanceFrequency")]
    private extern static bool QueryPerformanceFrequencyCE(ref Int64 lpFrequency);

    [DllImport(SYSDLL_NT, EntryPoint="GetLastError")]
    private extern static int GetLastErrorNT();

    [DllImport(COREDLL_CE, EntryPoint="GetLastError")]
    private extern static int GetLastErrorCE();

    [DllImport(SYSDLL_NT, EntryPoint="SetLastError")]
    private extern static void SetLastErrorNT(int dwErrCode);

    [DllImport(COREDLL_CE, EntryPoint="SetLastError")]
    private extern static void SetLastErrorCE(int dwErrCode);

    /// <summary>
    /// CharSet.Auto lets the runtime choose the Unicode or ANSI entry point and string marshalling
    /// for the platform.
    /// </summary>
    [DllImport(SYSDLL_NT, EntryPoint="FormatMessage", CharSet=System.Runtime.InteropServices.CharSet.Auto)]
    private extern static int FormatMessageNT(int dwFlags, IntPtr lpSource, int dwMessageId, int dwLanguageId, ref string lpBuffer, int nSize, IntPtr Arguments);

    [DllImport(COREDLL_CE, EntryPoint="FormatMessage", CharSet=System.Runtime.InteropServices.CharSet.Auto)]
    private extern static int FormatMessageCE(int dwFlags, IntPtr lpSource, int dwMessageId, int dwLanguageId, ref string lpBuffer, int nSize, IntPtr Arguments);

    #endregion

    #region Public wrapper methods

    /// <summary>
    /// The caller owns the returned block of size bytes and releases it with FreeHLocal;
    /// ByteArrayToPtr relies on this method for its buffers.
    /// </summary>
    public static IntPtr AllocHLocal(int size) {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          return LocalAllocNT(LPTR, size);
        case PlatformID.WinCE:
          return LocalAllocCE(LPTR, size);
        default:
          string msg = String.Format("AllocHLocal not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    /// <summary>
    /// LocalFree returns null on success and the original handle on failure. The result is stored
    /// back into hMem, so a successful free zeroes the caller's variable and a second call does
    /// nothing. A zero handle skips the platform check entirely.
    /// </summary>
    public static void FreeHLocal(ref IntPtr hMem) {
      if (hMem != IntPtr.Zero) {
        switch (Environment.OSVersion.Platform) {
          case PlatformID.Win32NT:
            hMem = LocalFreeNT(hMem);
            break;
          case PlatformID.WinCE:
            hMem = LocalFreeCE(hMem);
            break;
          default:
            string msg = String.Format("FreeHLocal not supported on current operating system ({0}).", Environment.OSVersion.ToString());
            throw new SystemException(msg);
        }
      }
      // A handle that is still nonzero here means the free failed, and the native error code is
      // carried in the exception.
      if (hMem != IntPtr.Zero) {
        throw new nsoftware.Sys.Internal.Private.CSystemException(GetLastError());
      }
    }

    public static bool QueryPerformanceCounter(ref Int64 lpPerformanceCount) {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          return QueryPerformanceCounterNT(ref lpPerformanceCount);
        case PlatformID.WinCE:
          return QueryPerformanceCounterCE(ref lpPerformanceCount);
        default:
          string msg = String.Format("QueryPerformanceCounter not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    public static bool QueryPerformanceFrequency(ref Int64 lpFrequency) {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          return QueryPerformanceFrequencyNT(ref lpFrequency);
        case PlatformID.WinCE:
          return QueryPerformanceFrequencyCE(ref lpFrequency);
        default:
          string msg = String.Format("QueryPerformanceFrequency not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    // Millisecond resolution for getting tick counts; no API counterpart in C#
    public static Int64 MyGetTickCount() {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          Int64 count = 0;
          Int64 freq = 0;
          // Only Win32NT uses the performance counter, and WinCE falls through to the clock below.
          // With freq 10,000,000, freq / 1000 is 10,000 counts per millisecond, so a count of
          // 50,000,000 gives 5,000.
          if (QueryPerformanceFrequency(ref freq) && QueryPerformanceCounter(ref count))
            return (count / (freq / 1000));
          break;
        default:
          break;
      }
      // DateTime ticks are 100 ns, so dividing by 10,000 gives milliseconds since year 1. This
      // origin differs from the counter's, so only differences between readings taken on the same
      // path mean anything.
      return (System.DateTime.Now.Ticks / 10000);
    }

    public static int GetLastError() {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          return GetLastErrorNT();
        case PlatformID.WinCE:
          return GetLastErrorCE();
        default:
          string msg = String.Format("GetLastError not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    public static void SetLastError(int dwErrCode) {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          SetLastErrorNT(dwErrCode);
          break;
        case PlatformID.WinCE:
          SetLastErrorCE(dwErrCode);
          break;
        default:
          string msg = String.Format("SetLastError not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    // Do nothing if no error to clear to preserve WIN32 error code (no way to *clear* per se)
    public static void ClearLastError() {
      if (GetLastError() != 0)
        SetLastError(0);
    }

    /// <summary>
    /// Passes every argument straight to the platform's import, and the public FormatMessage
    /// overload builds the flags for it.
    /// </summary>
    internal static int FormatMessage(
        int dwFlags,
        IntPtr lpSource,
        int dwMessageId,
        int dwLanguageId,
        ref string lpBuffer,
        int nSize,
        IntPtr Arguments) {
      switch (Environment.OSVersion.Platform) {
        case PlatformID.Win32NT:
          return FormatMessageNT(dwFlags, lpSource, dwMessageId, dwLanguageId, ref lpBuffer, nSize, Arguments);
        case PlatformID.WinCE:
          return FormatMessageCE(dwFlags, lpSource, dwMessageId, dwLanguageId, ref lpBuffer, nSize, Arguments);
        default:
          string msg = String.Format("FormatMessage not supported on current operating system ({0}).", Environment.OSVersion.ToString());
          throw new SystemException(msg);
      }
    }

    // Convenience method
    public static string FormatLastError() {
      // The error code is read before any other native call can replace it.
      return FormatMessage(GetLastError());
    }

    public static string FormatMessage(int messageId) {
      // The system message table is the source and the system allocates the buffer. Inserts such
      // as %1 stay literal, so no Arguments pointer is needed.
      int flags = FORMAT_MESSAGE_ALLOCATE_BUFFER | FORMAT_MESSAGE_FROM_SYSTEM | FORMAT_MESSAGE_IGNORE_INSERTS;
      string msg = "";
      int length = FormatMessage(flags, IntPtr.Zero, messageId, 0, ref msg, 0, IntPtr.Zero);
      if (msg != null && length > 0) {
        // System messages end in a line break, so trailing CR and LF characters are dropped; for
        // example, a 19-character text ending in "\r\n" keeps 17 characters.
        while (msg[length - 1] == '\r' || msg[length - 1] == '\n') {
          length--;
        }
        msg = msg.Substring(0, length);
      } else {
        // Covers both a null buffer and a zero length, which is what the call returns when it
        // finds no message.
        msg = "Unknown error.";
      }
      // The id is appended in lowercase hex; an unknown id of 123 yields "Unknown error. (7b)".
      return String.Format("{0} ({1:x})", msg, messageId);
    }

    /// <summary>
    /// Copies exactly size bytes starting at ptr, so size must not exceed the native block. A zero
    /// pointer gives null instead of an empty array.
    /// </summary>
    public static byte[] PtrToByteArray(IntPtr ptr, int size) {
      if (ptr == IntPtr.Zero)
        return null;
      byte[] bytes = new byte[size];
      Marshal.Copy(ptr, bytes, 0, size);
      return bytes;
    }

    public static IntPtr ByteArrayToPtr(byte[] bytes) {
      // A null array becomes length 0, and the overload then returns IntPtr.Zero without
      // allocating.
      return ByteArrayToPtr(bytes, 0, bytes == null ? 0 : bytes.Length);
    }

    /// <summary>
    /// The length bytes from offset are copied. The returned block comes from
    /// AllocHLocal and must be released with FreeHLocal. A null array yields IntPtr.Zero.
    /// </summary>
    public static IntPtr ByteArrayToPtr(byte[] bytes, int offset, int length) {
      if (bytes == null)
        return IntPtr.Zero;
      IntPtr ptr = AllocHLocal(length);
      Marshal.Copy(bytes, offset, ptr, length);
      return ptr;
    }

    #endregion

  }

}

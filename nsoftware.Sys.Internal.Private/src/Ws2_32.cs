using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Net;
using nsoftware.Sys.Internal.Private;

namespace nsoftware.Sys.Internal.Private {

  [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
  public class Ws2_32 {

    #region Native WIN32 and WINCE API constants

    private const string EMPTY_STRING = "";

    #endregion

    
    #region Native WIN32 and WINCE imports

    [DllImport("Ws2_32.dll", EntryPoint="WSAStartup")]
    private extern static int WSAStartup(UInt16 wVersionRequested, IntPtr lpWSAData);

    [DllImport("Ws2_32.dll", EntryPoint="WSACleanup")]
    private extern static int WSACleanup();

    [DllImport("Ws2_32.dll", EntryPoint="getservbyname")]
    private extern static IntPtr GetServByName(string name, string protocol);

    [DllImport("Ws2_32.dll", EntryPoint="getservbyport")]
    private extern static IntPtr GetServByPort(Int16 port, string protocol);

    [DllImport("Ws2_32.dll", EntryPoint="WSAGetLastError")]
    private extern static int WSAGetLastError();

    #endregion

    #region Public wrapper methods

    public static servent GetServiceByName(string name, string protocol) {
      WSADATA wsadata = new WSADATA();
      UInt16 version = 0x101;
      // Winsock must be started before the lookup. Version 0x101 asks for 1.1, with the low byte
      // as major and the high byte as minor.
      int error = WSAStartup(version, wsadata);
      if (error != 0) {
        throw new CSystemException(WSAGetLastError());
      }
      servent ret = new servent();
      try {
        // GetServByName returns a pointer into a static struct owned by the library, so copy it to a managed struct (ret) before WSACleanup below.
        IntPtr ptr = GetServByName(name, protocol);
        if (ptr == IntPtr.Zero) {
          // When the service is not found, a default servent is returned; the finally block still
          // runs WSACleanup.
          return ret;
        }
        ret = (servent) Marshal.PtrToStructure(ptr, typeof(servent));
        // The port arrives in network byte order and is converted here so that callers see the
        // host-order value.
        ret.port = IPAddress.NetworkToHostOrder(ret.port);
      } finally {
        WSACleanup();
      }
      return ret;
    }

    public static servent GetServiceByPort(int port, string protocol) {
      WSADATA wsadata = new WSADATA();
      UInt16 version = 0x101;
      int error = WSAStartup(version, wsadata);
      if (error != 0) {
        throw new CSystemException(WSAGetLastError());
      }
      servent ret = new servent();
      try {
        // The port is truncated to 16 bits and converted to network order before the lookup. The
        // returned port is converted back to host order, as in GetServiceByName.
        IntPtr ptr = GetServByPort(IPAddress.HostToNetworkOrder((Int16) port), protocol);
        if (ptr == IntPtr.Zero) {
          return ret;
        }
        ret = (servent) Marshal.PtrToStructure(ptr, typeof(servent));
        ret.port = IPAddress.NetworkToHostOrder(ret.port);
      } finally {
        WSACleanup();
      }
      return ret;
    }

    #endregion

    #region Unwrappers for .NET structs

    /// <summary>
    /// Walks the null-terminated pointer array that aliases points to and joins the names with
    /// single spaces. An absent list gives the empty string.
    /// </summary>
    public static string GetAliases(servent sv) {
      if ((IntPtr) sv.aliases == IntPtr.Zero)
        return EMPTY_STRING;
      IntPtr list = (IntPtr) sv.aliases;
      IntPtr curr = Marshal.ReadIntPtr(list);
      string ret = EMPTY_STRING;
      while (curr != IntPtr.Zero) {
        ret += ret.Length > 0 ? " " : "";
        ret += ReadCString(curr);
        // The pointer is stepped as a whole IntPtr, so the walk also works with 64-bit addresses.
        list = new IntPtr(list.ToInt64() + IntPtr.Size);
        curr = Marshal.ReadIntPtr(list);
      }
      return ret;
    }

    /// <summary>
    /// Scans up to the first zero byte and decodes the bytes as ASCII; the pointer must reference a
    /// terminated string.
    /// </summary>
    protected static string ReadCString(IntPtr ptr) {
      int len = 0;
      while (Marshal.ReadByte(ptr, len) != 0)
        len++;
      byte[] bytes = new byte[len];
      Marshal.Copy(ptr, bytes, 0, len);
      return Encoding.ASCII.GetString(bytes, 0, bytes.Length);
    }

    #endregion

  }

}

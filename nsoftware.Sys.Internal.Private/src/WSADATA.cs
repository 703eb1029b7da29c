using System;
using nsoftware.Sys.Internal.Private;

namespace nsoftware.Sys.Internal.Private {

  [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
  public class WSADATA : StructBase {

    #region Offsets

    /// <summary>
    /// The byte layout mirrors the native WSADATA: two 16-bit versions, text fields of 257 and 129
    /// characters, two 16-bit limits, then a pointer. Each offset builds on the one before it,
    /// so inserting or resizing a field shifts every later offset and structSize.
    /// </summary>
    static int posVersion = 0;
    static int posHighVersion = posVersion + sizeof(Int16);
    static int posDescription = posHighVersion + sizeof(Int16);
    /// <summary>
    /// The text fields are sized as CHAR_WIDTH * 257 and CHAR_WIDTH * 129, which leaves room for
    /// the characters plus a terminator.
    /// </summary>
    static int posSystemStatus = posDescription + CHAR_WIDTH * 257;
    static int posMaxSockets = posSystemStatus + CHAR_WIDTH * 129;
    static int posMaxUdpDg = posMaxSockets + sizeof(Int16);
    static int posVendorInfo = posMaxUdpDg + sizeof(Int16);
    static int structSize = posVendorInfo + PTR_SIZE;

    #endregion

    protected override int Size {
      get { return structSize; }
    }

    public Int16 wVersion {
      set { WriteInt16(posVersion, value); }
      get { return ReadInt16(posVersion); }
    }

    public Int16 wHighVersion {
      set { WriteInt16(posHighVersion, value); }
      get { return ReadInt16(posHighVersion); }
    }

    public string szDescription {
      set { WriteCString(posDescription, value, MAX_STRING_LENGTH); }
      get { return ReadCString(posDescription, MAX_STRING_LENGTH); }
    }

    public string szSystemStatus {
      set { WriteCString(posSystemStatus, value, MAX_STRING_LENGTH); }
      get { return ReadCString(posSystemStatus, MAX_STRING_LENGTH); }
    }

    public Int16 iMaxSockets {
      set { WriteInt16(posMaxSockets, value); }
      get { return ReadInt16(posMaxSockets); }
    }

    public Int16 iMaxUdpDg {
      set { WriteInt16(posMaxUdpDg, value); }
      get { return ReadInt16(posMaxUdpDg); }
    }

    public IntPtr lpVendorInfo {
      set { WriteIntPtr(posVendorInfo, value); }
      get { return ReadIntPtr(posVendorInfo); }
    }

    public WSADATA() {
    }

  }

}

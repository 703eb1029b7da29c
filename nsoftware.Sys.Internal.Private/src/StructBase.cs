using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;

namespace nsoftware.Sys.Internal.Private
{
	/// <summary>
	/// Wraps a native struct held in a raw LocalAlloc block, with reads and writes at byte offsets.
	/// Subclasses set the layout through Size and posStructSize.
	/// </summary>
	[EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class StructBase : IDisposable
	{
		/// <summary>
		/// A null wrapper converts to IntPtr.Zero, so it can be passed straight to native calls
		/// that accept a null pointer.
		/// </summary>
		public static implicit operator IntPtr(StructBase obj)
		{
			return obj == null ? IntPtr.Zero : obj.ptr;
		}


		public const int MAX_STRING_LENGTH = 256;

        protected static PlatformID osPlatform = Environment.OSVersion.Platform;  
		protected static Version osVersion = Environment.OSVersion.Version;
		/// <summary>
		/// Win32Windows systems are ANSI-only, so wide strings there are read and written one byte
		/// per char.
		/// </summary>
		protected static int CHAR_WIDTH = (osPlatform == PlatformID.Win32Windows) ? 1 : System.Runtime.InteropServices.Marshal.SystemDefaultCharSize;
		protected static int PTR_SIZE = IntPtr.Size;

		/// <summary>
		/// The offset of "dwSize" field member of the struct.
		/// Value must be -1 if dwSize is not on structure.
		/// </summary>
		protected virtual int posStructSize
		{
			get { return -1; }
		}
		/// <summary>
		/// The size of the struct in bytes.
		/// </summary>
		protected virtual int Size
		{
			get { return 0; }
		}


		public StructBase() : this(false,true)
		{
		}
		public IntPtr ptr = IntPtr.Zero;

        private bool wordBounded = false;
        private bool ansi = true;
		
		public StructBase(bool wordBounded, bool ansi)
		{
			this.wordBounded = wordBounded;
			this.ansi = ansi;

			ReAlloc();
			// The dwSize field is stamped right after allocation, because native callers that
			// check it reject a block whose size field is still empty.
			if(posStructSize > -1) Marshal.WriteInt32(ptr,posStructSize,dwSize);
		}
		public StructBase(IntPtr ptr) : this(false,true,ptr)
		{
		}
		/// <summary>
		/// Wraps memory owned elsewhere. If posStructSize is set, it still writes dwSize into that
		/// foreign block.
		/// </summary>
		public StructBase(bool wordBounded, bool ansi, IntPtr ptr)
		{
			this.wordBounded = wordBounded;
			this.ansi = ansi;

			this.ptr = ptr;
			if(posStructSize > -1) Marshal.WriteInt32(ptr,posStructSize,dwSize);
		}
		/// <summary>
		/// The finalizer calls Dispose, so a subclass's Dispose decides whether the native block is
		/// freed.
		/// </summary>
		~StructBase()
		{
			Dispose();
		}
		public virtual void Dispose()
		{
			CSystem.FreeHLocal(ref ptr);
		}
		
		//read/write utilities
		public int dwSize
		{
			get
			{
				if(!wordBounded) return Size;
			
				int size = Size;
				// Example: Size 13 gives (13/4)*4 + 4 = 16, and Size 12 stays 12.
				return (size / 4) * 4 + ((size % 4 == 0) ? 0 : 4);	// rounded up to a multiple of 4
			}
		}
		public void ReAlloc()
		{
			ReAlloc(dwSize);
		}
		public void ReAlloc(int size)
		{
			// The old block is freed first, so any pointers taken from the previous ptr are no
			// longer valid after this call.
			CSystem.FreeHLocal(ref ptr);
			ptr = CSystem.AllocHLocal(size);
		}
		
		protected void WriteCString(int offset, string value, int length)
		{
			// length is the field's byte length less its terminator slot. It is clamped so that
			// the terminator still fits in the declared struct size, and then to the string's own
			// length, in characters.
			int term = ansi ? 1 : CHAR_WIDTH;
			if(offset + length + term > Size)
				length = Size - offset - term;	//don't allow writing outside of bounds.

			// If there is no room we cannot write a null terminator.
			if(length <= 0) return;
			
			length = Math.Min(value.Length, ansi ? length : length / CHAR_WIDTH);

			IntPtr head = new IntPtr(ptr.ToInt64() + offset);
			if(ansi)
			{
				for(int i=0; i < length; i++)
				{
					Marshal.WriteByte(head,i,(byte)value[i]);
				}
				// The terminator goes at index length, inside the field's terminator slot.
				Marshal.WriteByte(head,length,(byte)0);
			}
			else	// wide chars.  This could be 1 byte for Win9X
			{
                // Marshal.Copy copies length chars of 2 bytes each, so the terminator offset is
                // scaled by CHAR_WIDTH.
                Marshal.Copy(value.ToCharArray(), 0, head, length);
                length *= CHAR_WIDTH;
                switch(CHAR_WIDTH)
				{
					case 1: Marshal.WriteByte(head,length,0); break;
					case 2: Marshal.WriteInt16(head,length,0); break;
				}
			}
		}
		protected string ReadCString(IntPtr head)
		{
			return ReadCString(head,MAX_STRING_LENGTH);
		}
		protected string ReadCString(IntPtr head, int length)
		{
            if (ansi)
            {
                return ReadCHARString(head, length);
            }
            else
            {
                return ReadWCHARString(head, length);
            }
		}
		protected string ReadCString(int offset, int length)
		{
			return ReadCString(offset,length, ansi);
		}
		protected string ReadCString(int offset, int length, bool ansi)
		{
			if(offset + length > Size)
				length = Size - offset;	//don't allow reading outside of bounds.
			if(length == 0) return "";
			IntPtr head = new IntPtr(ptr.ToInt64() + offset);
			if(ansi) 
			{
				return ReadCHARString(head, length);
			}
			else	// wide chars.  This could be 1 byte for Win9X
			{
				return ReadWCHARString(head, length);
			}
		}
		/// <summary>
		/// Scans for the first zero byte within length, so the result stops at the terminator or at
		/// the field end.
		/// </summary>
		protected string ReadCHARString(IntPtr head, int length)
		{
			for(int i=0; i < length; i++)
			{
				if(Marshal.ReadByte(head,i) == 0)
				{
					length = i;
					break;
				}
			}
			byte[] data = new byte[length];
			Marshal.Copy(head,data,0,length);
            return Encoding.ASCII.GetString(data, 0, data.Length);
		}
		protected string ReadWCHARString(IntPtr head, int length)
		{
			// Steps by CHAR_WIDTH to find the terminator. length is set to its byte offset, then
			// divided back into a char count.
			for(int i = 0; i < length; i+=CHAR_WIDTH)
			{
				switch(CHAR_WIDTH)
				{
					case 1 : if(Marshal.ReadByte(head,i) == 0) length = i; break;
					case 2 : if(Marshal.ReadInt16(head,i) == 0) length = i; break;
				}
			}
			char[] data = new char[length / CHAR_WIDTH];
			Marshal.Copy(head, data, 0, data.Length);
			return new string(data);
		}

		/// <summary>
		/// Reads through a pointer stored at offset as a narrow string, whatever mode the object is
		/// in. The ansi flag is restored afterwards.
		/// </summary>
		protected string ReadPCHARString(int offset)
		{
			bool b = ansi;
			ansi = true;
			string s = ReadCString(ReadIntPtr(offset));
			ansi = b;
			return s;
		}
		protected string ReadPWCHARString(int offset)
		{
			bool b = ansi;
			ansi = false;
			string s = ReadCString(ReadIntPtr(offset));
			ansi = b;
			return s;
		}
		
		
		protected byte[] ReadBString(IntPtr head, int length)
		{
			byte[] result = new byte[length];
			Marshal.Copy(head,result,0,length);
			return result;
		}
		protected void WriteBString(int offset, byte[] value, int length)
		{
			if(offset + length > Size)
				length = Size - offset;	//don't allow writing outside of bounds
			
			// if length is zero, there is nothing to write.
			if(length == 0) return;

			length = Math.Min(value.Length, length);

			IntPtr head = new IntPtr(ptr.ToInt64() + offset);
			Marshal.Copy(value,0,head,length);
		}
		protected byte[] ReadBString(int offset, int length)
		{
			if(offset + length > Size)
				length = Size - offset;	//don't allow reading outside of bounds
			if(length == 0) return new byte[0];
			IntPtr head = new IntPtr(ptr.ToInt64() + offset);
			byte[] data = new byte[length];
			Marshal.Copy(head,data,0,length);
			return data;
		}
		/// <summary>
		/// Returns a pointer into this block, not a copy. It throws rather than clamping when the
		/// range goes past Size.
		/// </summary>
		protected IntPtr ReadStruct(int offset, int size)
		{
			if(offset + size > Size)
			{
				throw new Exception("Cannot read structure: offset plus length is out of bounds.");
			}
			return new IntPtr(ptr.ToInt64() + offset);
		}
		protected void WriteIntPtr(int offset, IntPtr ptr)
		{
			WriteLong(offset,ptr.ToInt64(),PTR_SIZE);
		}
		protected IntPtr ReadIntPtr(int offset)
		{
			return new IntPtr(ReadLong(offset,PTR_SIZE));
		}
		protected void WriteByte(int offset, byte value)
		{
			Marshal.WriteByte(ptr,offset,value);
		}
		protected byte ReadByte(int offset)
		{
			return Marshal.ReadByte(ptr,offset);
		}
		protected void WriteInt16(int offset, Int16 value)
		{
			Marshal.WriteInt16(ptr,offset,value);
		}
		protected Int16 ReadInt16(int offset)
		{
			return Marshal.ReadInt16(ptr,offset);
		}
		protected void WriteInt32(int offset, Int32 value)
		{
			Marshal.WriteInt32(ptr,offset,value);
		}
		protected Int32 ReadInt32(int offset)
		{
			return Marshal.ReadInt32(ptr,offset);
		}

		/// <summary>
		/// Little-endian byte order of `length` bytes. This lets pointer-sized fields be read and
		/// written as 4 or 8 bytes.
		/// </summary>
		protected void WriteLong(int offset, long value, int length)
		{
			for(int i=0; i < length; i++)
			{
				Marshal.WriteByte(ptr,offset+i,(byte)(value >> (8 * i)));
			}
		}
		protected long ReadLong(int offset, int length)
		{
			long v = 0;
			for(int i=length; i > 0 ; i--)
			{
				// Bytes are read from the highest one down, so the first byte ends up least
				// significant.
				v = v << 8 | ReadByte(offset+i-1);
			}
			return v;
		}
	}
}

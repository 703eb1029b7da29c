// Stand-in for the Microsoft.DirectX.DirectSound sound devices (a device: a plain stand-in, not a
// rebuilt DirectX), with the members WinmorSetup.vb calls. The devices themselves are written by
// the WINMOR Setup work; until then each member that would touch one throws
// NotImplementedException.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace Microsoft.DirectX.DirectSound
{
    public enum CooperativeLevel { Normal = 1, Priority = 2, WritePrimary = 3 }

    [Flags]
    public enum BufferPlayFlags { Default = 0, Looping = 1 }

    public class SoundException : Exception
    {
        public SoundException(string message) : base(message) { }
    }

    public struct DeviceInformation
    {
        public string Description { get; set; }
        public Guid DriverGuid { get; set; }
    }

    public class DevicesCollection : IEnumerable
    {
        public void Reset() { throw new NotImplementedException(); }
        public IEnumerator GetEnumerator() { throw new NotImplementedException(); }
    }

    public class CaptureDevicesCollection : IEnumerable
    {
        public void Reset() { throw new NotImplementedException(); }
        public IEnumerator GetEnumerator() { throw new NotImplementedException(); }
    }

    public class Device
    {
        public Device(Guid driverGuid) { throw new NotImplementedException(); }
        public void SetCooperativeLevel(Control owner, CooperativeLevel level) { throw new NotImplementedException(); }
    }

    public struct BufferStatus
    {
        public bool Playing { get; set; }
    }

    public class SecondaryBuffer : IDisposable
    {
        public SecondaryBuffer(Stream source, Device device) { throw new NotImplementedException(); }
        public int Volume { get; set; }
        public BufferStatus Status { get { throw new NotImplementedException(); } }
        public void Play(int priority, BufferPlayFlags flags) { throw new NotImplementedException(); }
        public void Dispose() { }
    }
}

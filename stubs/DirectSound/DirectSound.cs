// Stand-in for the Microsoft.DirectX.DirectSound sound devices (a device: a plain stand-in, not a
// rebuilt DirectX), with the members WinmorSetup.vb and the WINMOR TNC call. Its devices are a few
// "virtual lines": playing into line N streams the sound's 16-bit mono samples in real time as
// UDP datagrams to 127.0.0.1, port 8790 + N; capturing from line N receives them, with silence
// while nothing plays. Two programs, each playing into the line the other captures, hear each
// other. The "Primary" devices are line 1.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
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

    // The virtual lines: their names, driver GUIDs and UDP ports.
    internal static class VirtualLines
    {
        public const int Count = 3;
        public const int BasePort = 8790;
        public const int SampleRate = 12000;

        public static Guid LineGuid(int line) { return new Guid("5649524c-4c49-4e45-0000-0000000000" + line.ToString("X2")); }

        public static int Line(Guid guid)
        {
            byte[] bytes = guid.ToByteArray();
            int line = bytes[15];
            if (new Guid(bytes) != LineGuid(line) || line > Count) throw new SoundException("No such sound device: " + guid);
            return line == 0 ? 1 : line;
        }

        public static IEnumerator Devices(string primary)
        {
            List<DeviceInformation> devices = new List<DeviceInformation>();
            devices.Add(new DeviceInformation { Description = primary, DriverGuid = LineGuid(0) });
            for (int line = 1; line <= Count; line++)
                devices.Add(new DeviceInformation { Description = "Virtual Line " + line, DriverGuid = LineGuid(line) });
            return devices.GetEnumerator();
        }

        public static IPEndPoint EndPoint(int line) { return new IPEndPoint(IPAddress.Loopback, BasePort + line); }
    }

    public class DevicesCollection : IEnumerable
    {
        public void Reset() { }
        public IEnumerator GetEnumerator() { return VirtualLines.Devices("Primary Sound Driver"); }
    }

    public class CaptureDevicesCollection : IEnumerable
    {
        public void Reset() { }
        public IEnumerator GetEnumerator() { return VirtualLines.Devices("Primary Sound Capture Driver"); }
    }

    public class Device
    {
        public Device(Guid driverGuid) { Line = VirtualLines.Line(driverGuid); }
        internal int Line { get; private set; }
        /// <summary>
        /// Does nothing in this stub and ignores owner and level, unlike DirectSound, where it sets
        /// how the application shares the sound device.
        /// </summary>
        public void SetCooperativeLevel(Control owner, CooperativeLevel level) { }
    }

    public struct BufferStatus
    {
        public bool Playing { get; set; }
    }

    // A sound read from a WAV (16-bit mono PCM) stream, played into the device's line.
    public class SecondaryBuffer : IDisposable
    {
        private readonly short[] samples;
        private readonly int line;
        private volatile bool playing, stop;

        public SecondaryBuffer(Stream source, Device device)
        {
            line = device.Line;
            BinaryReader reader = new BinaryReader(source);
            if (new string(reader.ReadChars(4)) != "RIFF") throw new SoundException("Not a RIFF sound");
            reader.ReadInt32();
            if (new string(reader.ReadChars(4)) != "WAVE") throw new SoundException("Not a WAVE sound");
            while (true)
            {
                string chunk = new string(reader.ReadChars(4));
                int size = reader.ReadInt32();
                if (chunk == "fmt ")
                {
                    byte[] format = reader.ReadBytes(size);
                    if (BitConverter.ToInt16(format, 2) != 1 || BitConverter.ToInt16(format, 14) != 16)
                        throw new SoundException("Only 16-bit mono sound is played");
                }
                else if (chunk == "data")
                {
                    byte[] data = reader.ReadBytes(size);
                    samples = new short[data.Length / 2];
                    Buffer.BlockCopy(data, 0, samples, 0, samples.Length * 2);
                    return;
                }
                else reader.ReadBytes(size);
            }
        }

        // Hundredths of a decibel, -10000 (silent) to 0 (full volume).
        public int Volume { get; set; }

        public BufferStatus Status { get { return new BufferStatus { Playing = playing }; } }

        public void Play(int priority, BufferPlayFlags flags)
        {
            Stop();
            stop = false;
            playing = true;
            // Volume is read only here, when Play starts, so setting it during playback changes
            // nothing in this stub. In DirectSound, a playing buffer follows the new volume.
            double gain = Math.Pow(10, Math.Min(0, Volume) / 2000.0);
            Thread player = new Thread(() => Stream(gain, (flags & BufferPlayFlags.Looping) != 0));
            player.IsBackground = true;
            player.Start();
        }

        public void Stop()
        {
            stop = true;
            while (playing) Thread.Sleep(1);
        }

        public void Dispose() { Stop(); }

        // Sends 10 ms of samples at a time, paced by the clock.
        private void Stream(double gain, bool looping)
        {
            const int chunk = VirtualLines.SampleRate / 100;
            using (UdpClient client = new UdpClient(AddressFamily.InterNetwork))
            {
                Stopwatch clock = Stopwatch.StartNew();
                long sent = 0;
                int position = 0;
                while (!stop && (looping || position < samples.Length))
                {
                    int count = looping ? chunk : Math.Min(chunk, samples.Length - position);
                    byte[] datagram = new byte[count * 2];
                    for (int i = 0; i < count; i++)
                    {
                        short sample = (short)Math.Round(samples[(position + i) % samples.Length] * gain);
                        datagram[2 * i] = (byte)sample;
                        datagram[2 * i + 1] = (byte)(sample >> 8);
                    }
                    position = looping ? (position + count) % samples.Length : position + count;
                    sent += count;
                    client.Send(datagram, datagram.Length, VirtualLines.EndPoint(line));
                    int wait = (int)(sent * 1000 / VirtualLines.SampleRate - clock.ElapsedMilliseconds);
                    if (wait > 0) Thread.Sleep(wait);
                }
            }
            playing = false;
        }
    }

    public class Capture
    {
        public Capture(Guid driverGuid) { Line = VirtualLines.Line(driverGuid); }
        internal int Line { get; private set; }
    }

    /// <summary>
    /// Carries no format or size in this stub, where capture is always 16-bit mono at 12000 samples
    /// a second. In DirectSound, the description supplies both.
    /// </summary>
    public class CaptureBufferDescription { }

    // What arrives on the capture device's line, as 16-bit mono samples at 12000 a second. While
    // nothing arrives for 100 ms the line reads as silence, so time keeps its pace.
    public class CaptureBuffer : IDisposable
    {
        private readonly int line;
        private readonly Queue<byte[]> received = new Queue<byte[]>();
        private UdpClient client;
        private Stopwatch clock;
        private long delivered, lastArrival;

        public CaptureBuffer(CaptureBufferDescription description, Capture device) { line = device.Line; }

        public bool Capturing { get { return client != null; } }

        /// <summary>
        /// looping is ignored here, and capture runs until Stop. In DirectSound, a capture started
        /// without looping stops once the buffer is full.
        /// </summary>
        public void Start(bool looping)
        {
            if (client != null) return;
            try { client = new UdpClient(VirtualLines.EndPoint(line)); }
            catch (SocketException e) { throw new SoundException("Virtual Line " + line + " is being captured already: " + e.Message); }
            clock = Stopwatch.StartNew();
            delivered = 0;
            Thread receiver = new Thread(Receive);
            receiver.IsBackground = true;
            receiver.Start(client);
        }

        public void Stop()
        {
            UdpClient c = client;
            client = null;
            if (c != null) c.Close();
        }

        public void Dispose() { Stop(); }

        // The bytes that came in since the last Read, with silence for the idle time.
        public byte[] Read()
        {
            if (client == null) return new byte[0];
            MemoryStream data = new MemoryStream();
            lock (received)
            {
                while (received.Count > 0)
                {
                    byte[] datagram = received.Dequeue();
                    data.Write(datagram, 0, datagram.Length);
                }
            }
            long now = clock.ElapsedMilliseconds;
            long expected = now * VirtualLines.SampleRate / 1000;
            delivered += data.Length / 2;
            if (data.Length == 0 && now - Interlocked.Read(ref lastArrival) >= 100 && delivered < expected)
            {
                data.Write(new byte[(expected - delivered) * 2], 0, (int)(expected - delivered) * 2);
                delivered = expected;
            }
            return data.ToArray();
        }

        private void Receive(object state)
        {
            UdpClient c = (UdpClient)state;
            IPEndPoint from = null;
            try
            {
                while (true)
                {
                    byte[] datagram = c.Receive(ref from);
                    lock (received) received.Enqueue(datagram);
                    Interlocked.Exchange(ref lastArrival, clock.ElapsedMilliseconds);
                }
            }
            catch (ObjectDisposedException) { }
            catch (SocketException) { }
        }
    }
}

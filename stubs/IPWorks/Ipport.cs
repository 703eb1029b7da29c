// Stand-in for the nsoftware.IPWorks Ipport component, which no registry serves: a TCP client on
// System.Net.Sockets with the members the program calls. Connect blocks and throws on failure;
// OnConnected, OnReadyToSend, OnDataIn, OnError and OnDisconnected are queued and delivered on the
// creating thread's SynchronizationContext when it has one (else at once on the reading thread),
// and DoEvents delivers whatever is still pending. Only loopback addresses are reached.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace nsoftware.IPWorks
{
    public class IPWorksException : Exception
    {
        public IPWorksException(int code, string message) : base(message) { Code = code; }
        public int Code { get; private set; }
    }

    public class IpportConnectedEventArgs : EventArgs
    {
        public IpportConnectedEventArgs(int statusCode, string description) { StatusCode = statusCode; Description = description; }
        public int StatusCode { get; private set; }
        public string Description { get; private set; }
    }

    public class IpportDataInEventArgs : EventArgs
    {
        public IpportDataInEventArgs(byte[] textB) { TextB = textB; }
        public byte[] TextB { get; private set; }
        public string Text { get { return Loopback.Latin1.GetString(TextB); } }
    }

    public class IpportDisconnectedEventArgs : EventArgs
    {
        public IpportDisconnectedEventArgs(int statusCode, string description) { StatusCode = statusCode; Description = description; }
        public int StatusCode { get; private set; }
        public string Description { get; private set; }
    }

    public class IpportErrorEventArgs : EventArgs
    {
        public IpportErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
        public int ErrorCode { get; private set; }
        public string Description { get; private set; }
    }

    public class IpportReadyToSendEventArgs : EventArgs { }

    // Name resolution that only accepts this machine: any other address is unreachable here.
    internal static class Loopback
    {
        public static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        public static IPAddress Resolve(string host)
        {
            IPAddress[] addresses;
            try { addresses = Dns.GetHostAddresses(host); }
            catch (Exception ex) { throw new IPWorksException(11001, "Host not found: " + host + " (" + ex.Message + ")"); }
            foreach (IPAddress address in addresses)
                if (IPAddress.IsLoopback(address) && address.AddressFamily == AddressFamily.InterNetwork) return address;
            throw new IPWorksException(10051, "Network is unreachable: " + host);
        }
    }

    public class Ipport : Component
    {
        private readonly SynchronizationContext context = SynchronizationContext.Current;
        private readonly Queue<KeyValuePair<string, EventArgs>> pending = new Queue<KeyValuePair<string, EventArgs>>();
        private readonly object drainLock = new object();
        private TcpClient client;
        private NetworkStream stream;
        private bool disposed;

        public event EventHandler<IpportConnectedEventArgs> OnConnected;
        public event EventHandler<IpportDataInEventArgs> OnDataIn;
        public event EventHandler<IpportDisconnectedEventArgs> OnDisconnected;
        public event EventHandler<IpportErrorEventArgs> OnError;
        public event EventHandler<IpportReadyToSendEventArgs> OnReadyToSend;

        public Ipport() { }
        public Ipport(IContainer container) { container.Add(this); }

        public string About { get; set; }
        public int Timeout { get; set; }
        /// <summary>
        /// Stored but never applied to the socket in this stub. In IPWorks, Linger governs how the
        /// connection is closed.
        /// </summary>
        public bool Linger { get; set; }
        public int BytesSent { get; private set; }

        /// <summary>
        /// Returns an empty string whatever the setting and changes nothing. In IPWorks, Config
        /// reads or sets a configuration setting.
        /// </summary>
        public string Config(string setting) { return ""; }

        public bool Connected
        {
            get { return client != null && client.Connected; }
            set { if (!value) Disconnect(); }
        }

        public void Connect(string host, int port)
        {
            Disconnect();
            IPAddress address = Loopback.Resolve(host);
            TcpClient tcp = new TcpClient(AddressFamily.InterNetwork);
            try
            {
                IAsyncResult result = tcp.BeginConnect(address, port, null, null);
                if (!result.AsyncWaitHandle.WaitOne(Timeout > 0 ? Timeout * 1000 : -1))
                    throw new IPWorksException(10060, "Timeout connecting to " + host + ":" + port);
                tcp.EndConnect(result);
            }
            catch (SocketException ex)
            {
                tcp.Close();
                throw new IPWorksException(ex.ErrorCode, ex.Message);
            }
            catch
            {
                tcp.Close();
                throw;
            }
            client = tcp;
            stream = tcp.GetStream();
            Raise("Connected", new IpportConnectedEventArgs(0, "OK"));
            Raise("ReadyToSend", new IpportReadyToSendEventArgs());
            Thread reader = new Thread(() => Read(tcp, stream));
            reader.IsBackground = true;
            reader.Start();
        }

        public string DataToSend { set { Send(Loopback.Latin1.GetBytes(value)); } }
        public byte[] DataToSendB { set { Send(value); } }

        public void Send(byte[] data)
        {
            if (stream == null) throw new IPWorksException(10057, "Not connected");
            stream.Write(data, 0, data.Length);
            BytesSent = data.Length;
        }

        public void Disconnect()
        {
            TcpClient tcp = client;
            client = null;
            stream = null;
            if (tcp == null) return;
            try { tcp.Close(); } catch { }
            Raise("Disconnected", new IpportDisconnectedEventArgs(0, "OK"));
        }

        public void DoEvents()
        {
            Drain();
        }

        protected override void Dispose(bool disposing)
        {
            Disconnect();
            disposed = true;
            base.Dispose(disposing);
        }

        private void Read(TcpClient tcp, NetworkStream from)
        {
            byte[] buffer = new byte[4096];
            try
            {
                int count;
                while ((count = from.Read(buffer, 0, buffer.Length)) > 0)
                {
                    byte[] data = new byte[count];
                    Array.Copy(buffer, data, count);
                    Raise("DataIn", new IpportDataInEventArgs(data));
                }
            }
            catch (Exception ex)
            {
                // A read that fails because this side closed the socket is no error.
                if (client != tcp) return;
                Raise("Error", new IpportErrorEventArgs(10054, ex.Message));
            }
            if (client != tcp) return;
            client = null;
            stream = null;
            try { tcp.Close(); } catch { }
            Raise("Disconnected", new IpportDisconnectedEventArgs(0, "Connection closed by the remote host"));
        }

        private void Raise(string name, EventArgs e)
        {
            lock (pending) pending.Enqueue(new KeyValuePair<string, EventArgs>(name, e));
            if (context != null) context.Post(state => Drain(), null);
            else Drain();
        }

        private void Drain()
        {
            lock (drainLock)
            {
                while (true)
                {
                    KeyValuePair<string, EventArgs> next;
                    lock (pending)
                    {
                        if (pending.Count == 0) return;
                        next = pending.Dequeue();
                    }
                    if (disposed) continue;
                    switch (next.Key)
                    {
                        case "Connected": if (OnConnected != null) OnConnected(this, (IpportConnectedEventArgs)next.Value); break;
                        case "ReadyToSend": if (OnReadyToSend != null) OnReadyToSend(this, (IpportReadyToSendEventArgs)next.Value); break;
                        case "DataIn": if (OnDataIn != null) OnDataIn(this, (IpportDataInEventArgs)next.Value); break;
                        case "Error": if (OnError != null) OnError(this, (IpportErrorEventArgs)next.Value); break;
                        case "Disconnected": if (OnDisconnected != null) OnDisconnected(this, (IpportDisconnectedEventArgs)next.Value); break;
                    }
                }
            }
        }
    }
}

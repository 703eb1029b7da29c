// Stand-in for the nsoftware.IPWorks Udpport component, which no registry serves: sends datagrams
// with System.Net.Sockets to RemoteHost:RemotePort while Active. Only loopback addresses are
// reached.
using System.ComponentModel;
using System.Net;
using System.Net.Sockets;

namespace nsoftware.IPWorks
{
    /// <summary>
    /// Holds an IPv4 UdpClient only while Active is true, and Send passes each byte array through
    /// it to RemoteHost and RemotePort.
    /// </summary>
    public class Udpport : Component
    {
        private UdpClient client;

        public Udpport() { }
        public Udpport(IContainer container) { container.Add(this); }

        public string RemoteHost { get; set; }
        public int RemotePort { get; set; }
        public bool AcceptData { get; set; }

        public bool Active
        {
            get { return client != null; }
            set
            {
                if (value && client == null) client = new UdpClient(AddressFamily.InterNetwork);
                if (!value && client != null) { client.Close(); client = null; }
            }
        }

        public void Send(byte[] data)
        {
            if (client == null) throw new IPWorksException(10057, "Not active");
            client.Send(data, data.Length, new IPEndPoint(Loopback.Resolve(RemoteHost), RemotePort));
        }

        protected override void Dispose(bool disposing)
        {
            Active = false;
            base.Dispose(disposing);
        }
    }
}

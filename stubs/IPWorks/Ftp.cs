// Stand-in for the nsoftware.IPWorks Ftp component, which no registry serves: a small FTP client
// on System.Net.Sockets (USER/PASS, CWD, TYPE, SIZE, PASV, RETR, QUIT) with the members the
// program calls. Download writes RemoteFile to LocalFile and raises OnTransfer as bytes arrive and
// OnEndTransfer before it returns. Only loopback addresses are reached.
using System;
using System.ComponentModel;
using System.IO;
using System.Net.Sockets;
using System.Text.RegularExpressions;

namespace nsoftware.IPWorks
{
    public enum FtpTransferModes { tmDefault = 0, tmASCII = 1, tmBinary = 2 }

    public class FtpTransferEventArgs : EventArgs
    {
        public FtpTransferEventArgs(long bytesTransferred) { BytesTransferred = bytesTransferred; }
        public long BytesTransferred { get; private set; }
    }

    public class FtpEndTransferEventArgs : EventArgs { }

    public class FtpErrorEventArgs : EventArgs
    {
        public FtpErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
        public int ErrorCode { get; private set; }
        public string Description { get; private set; }
    }

    public class Ftp : Component
    {
        private TcpClient control;
        private StreamReader reader;
        private NetworkStream stream;

        public event EventHandler<FtpTransferEventArgs> OnTransfer;
        public event EventHandler<FtpEndTransferEventArgs> OnEndTransfer;
        public event EventHandler<FtpErrorEventArgs> OnError;

        public Ftp() { }
        public Ftp(IContainer container) { container.Add(this); }

        public string About { get; set; }
        /// <summary>
        /// Passive is stored but ignored, because Download always sends PASV. IPWorks uses an
        /// active PORT connection when Passive is false.
        /// </summary>
        public bool Passive { get; set; }
        public FtpTransferModes TransferMode { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        public string RemoteHost { get; set; }
        public int RemotePort { get; set; }
        public string RemotePath { get; set; }
        public string RemoteFile { get; set; }
        public string LocalFile { get; set; }

        public void Logon()
        {
            Logoff();
            control = new TcpClient(AddressFamily.InterNetwork);
            try { control.Connect(Loopback.Resolve(RemoteHost), RemotePort > 0 ? RemotePort : 21); }
            catch (SocketException ex) { control = null; throw new IPWorksException(ex.ErrorCode, ex.Message); }
            stream = control.GetStream();
            reader = new StreamReader(stream, Loopback.Latin1);
            Expect(Reply(), 2);
            if (Command("USER " + User) == 331) Expect(Command("PASS " + Password), 2);
            Expect(Command(TransferMode == FtpTransferModes.tmASCII ? "TYPE A" : "TYPE I"), 2);
            if (!string.IsNullOrEmpty(RemotePath)) Expect(Command("CWD " + RemotePath), 2);
        }

        public bool FileExists()
        {
            return Command("SIZE " + RemoteFile) == 213;
        }

        public void Download()
        {
            if (control == null) throw new IPWorksException(118, "Not logged on");
            Expect(Command("PASV"), 2);
            Match m = Regex.Match(lastReply, @"(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)");
            if (!m.Success) throw new IPWorksException(127, lastReply);
            int port = int.Parse(m.Groups[5].Value) * 256 + int.Parse(m.Groups[6].Value);
            using (TcpClient data = new TcpClient(AddressFamily.InterNetwork))
            {
                data.Connect(Loopback.Resolve(RemoteHost), port);
                Expect(Command("RETR " + RemoteFile), 1);
                long total = 0;
                using (NetworkStream input = data.GetStream())
                using (FileStream output = new FileStream(LocalFile, FileMode.Create, FileAccess.Write))
                {
                    byte[] buffer = new byte[8192];
                    int count;
                    while ((count = input.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        output.Write(buffer, 0, count);
                        total += count;
                        if (OnTransfer != null) OnTransfer(this, new FtpTransferEventArgs(total));
                    }
                }
            }
            Expect(Reply(), 2);
            if (OnEndTransfer != null) OnEndTransfer(this, new FtpEndTransferEventArgs());
        }

        public void Logoff()
        {
            if (control == null) return;
            try { Command("QUIT"); } catch { }
            Close();
        }

        /// <summary>
        /// Does nothing in this stub, where every event is raised synchronously inside Download or
        /// Logon. In IPWorks, DoEvents processes pending events.
        /// </summary>
        public void DoEvents() { }

        protected override void Dispose(bool disposing)
        {
            Close();
            base.Dispose(disposing);
        }

        private string lastReply = "";

        private void Close()
        {
            TcpClient c = control;
            control = null;
            if (c != null) try { c.Close(); } catch { }
        }

        private int Command(string line)
        {
            byte[] bytes = Loopback.Latin1.GetBytes(line + "\r\n");
            stream.Write(bytes, 0, bytes.Length);
            return Reply();
        }

        // Reads one reply, multi-line ones included, and returns its code.
        private int Reply()
        {
            string line = reader.ReadLine();
            if (line == null || line.Length < 3) throw new IPWorksException(10054, "Connection closed by the FTP server");
            string code = line.Substring(0, 3);
            if (line.Length > 3 && line[3] == '-')
                while (line != null && !(line.StartsWith(code) && (line.Length == 3 || line[3] == ' '))) line = reader.ReadLine();
            lastReply = line ?? "";
            return int.Parse(code);
        }

        private void Expect(int code, int kind)
        {
            if (code / 100 == kind) return;
            IPWorksException ex = new IPWorksException(code, lastReply);
            if (OnError != null) OnError(this, new FtpErrorEventArgs(code, lastReply));
            throw ex;
        }
    }
}

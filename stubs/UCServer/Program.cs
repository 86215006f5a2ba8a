// Stand-in for the UC server: an in-memory table store that speaks the UC client's wire format
// (framed XML over TCP, FindServer over UDP) and simulates calls and messages as rows, so that
// UCClient.Session, devUC and the tray can be tried on one machine. It is NOT the real server:
// no phones or PBX are driven, nothing is written back to the data file, and every reply is
// computed from the tables loaded from data.xml.
//
//   mono UCServer.exe [--port 21060] [--udp 21059] [--data data.xml] [--quiet]
//   mono UCServer.exe ring --port 21060 --device 201 --from 0123456789 [--name Caller]
//
// Files: Program.cs (command line, sockets, framing), Store.cs (tables, queries, monitors),
// Calls.cs (telephony and message commands).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace UCServer
{
    static class Program
    {
        public static bool Quiet;

        static int Main(string[] args)
        {
            var verb = args.Length > 0 && !args[0].StartsWith("--") ? args[0].ToLowerInvariant() : "";
            var opt = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            for (int i = verb == "" ? 0 : 1; i < args.Length; i++)
            {
                if (!args[i].StartsWith("--")) { Console.Error.WriteLine("unexpected argument " + args[i]); return 2; }
                bool hasValue = i + 1 < args.Length && !args[i + 1].StartsWith("--");
                opt[args[i].Substring(2)] = hasValue ? args[++i] : "1";
            }
            int port = Int(opt, "port", 21060);
            if (verb == "ring") return Ring(port, Get(opt, "device"), Get(opt, "from"), Get(opt, "name"));
            if (verb != "") { Console.Error.WriteLine("unknown command " + verb + " (only: ring)"); return 2; }

            Quiet = opt.ContainsKey("quiet");
            string data = Get(opt, "data");
            if (data == "") data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.xml");
            var store = new Store();
            try { store.Load(data); }
            catch (Exception ex) { Console.Error.WriteLine("cannot load " + data + ": " + ex.Message); return 1; }

            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            StartDiscovery(Int(opt, "udp", 21059), port);
            Console.WriteLine("UCServer stand-in on 127.0.0.1:" + port + ", data " + Path.GetFullPath(data));
            int no = 0;
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Connection(store, client, ++no).Start();
            }
        }

        static string Get(Dictionary<string, string> o, string k) => o.TryGetValue(k, out var v) ? v : "";
        static int Int(Dictionary<string, string> o, string k, int def) => int.TryParse(Get(o, k), out var v) ? v : def;

        public static void Log(string s)
        {
            if (!Quiet) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + s);
        }

        /// <summary>Answers FindServer datagrams on 127.0.0.1 (never broadcasts).</summary>
        static void StartDiscovery(int udpPort, int tcpPort)
        {
            UdpClient udp;
            try { udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, udpPort)); }
            catch (SocketException ex) { Console.WriteLine("discovery off: UDP " + udpPort + ": " + ex.Message); return; }
            var reply = Encoding.Unicode.GetBytes("<packet><command>ServerFound</command><port>" + tcpPort + "</port></packet>");
            new Thread(() =>
            {
                while (true)
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    try
                    {
                        udp.Receive(ref from);
                        udp.Send(reply, reply.Length, from);
                        Log("FindServer from " + from);
                    }
                    catch (SocketException) { }
                }
            }) { IsBackground = true, Name = "discovery" }.Start();
        }

        /// <summary>The ring subcommand: asks a running server to ring a device from outside.</summary>
        static int Ring(int port, string device, string from, string name)
        {
            if (device == "" || from == "")
            {
                Console.Error.WriteLine("usage: UCServer.exe ring --port P --device 201 --from 0123456789 [--name Caller]");
                return 2;
            }
            try
            {
                using (var tcp = new TcpClient())
                {
                    tcp.Connect(IPAddress.Loopback, port);
                    var s = tcp.GetStream();
                    string rid = "RING:" + Guid.NewGuid().ToString("D").ToUpperInvariant();
                    Wire.Write(s, new XElement("Packet", new XElement("Command", "Ring"), new XElement("Entity", "DEVICE"),
                        new XElement("RequestId", rid), new XElement("Destination", device), new XElement("From", from),
                        name == "" ? null : new XElement("Name", name)));
                    XElement r;
                    while ((r = Wire.Read(s)) != null)
                        if (X.Eq(X.Str(r, "Type"), "Response") && X.Eq(X.Str(r, "RequestId"), rid)) break;
                    if (r == null) { Console.Error.WriteLine("the server closed the connection without a reply"); return 1; }
                    string result = X.Str(r, "Result"), code = X.Str(r, "ErrorCode");
                    Console.WriteLine(result + (code == "" ? "" : " " + code + ": " + X.Str(r, "ErrorText"))
                        + (X.Str(r, "Id") == "" ? "" : " connection " + X.Str(r, "Id")));
                    return result == "SUCCESS" ? 0 : 1;
                }
            }
            catch (Exception ex) { Console.Error.WriteLine("ring: " + ex.Message); return 1; }
        }
    }

    /// <summary>Frames: a 4-byte little-endian length, then that many bytes of UTF-8 XML.</summary>
    static class Wire
    {
        public static XElement Read(Stream s)
        {
            var head = ReadExact(s, 4);
            if (head == null) return null;
            int n = head[0] | head[1] << 8 | head[2] << 16 | head[3] << 24;
            if (n < 0 || n > 64 << 20) throw new IOException("bad frame length " + n);
            var body = ReadExact(s, n);
            if (body == null) return null;
            return XElement.Parse(Encoding.UTF8.GetString(body).TrimStart('\uFEFF'));
        }

        static byte[] ReadExact(Stream s, int n)
        {
            var buf = new byte[n];
            for (int got = 0; got < n;)
            {
                int k = s.Read(buf, got, n - got);
                if (k <= 0) return null;
                got += k;
            }
            return buf;
        }

        public static byte[] Frame(XElement e)
        {
            var body = new UTF8Encoding(false).GetBytes(e.ToString(SaveOptions.DisableFormatting));
            var f = new byte[body.Length + 4];
            BitConverter.GetBytes(body.Length).CopyTo(f, 0);
            if (!BitConverter.IsLittleEndian) Array.Reverse(f, 0, 4);
            body.CopyTo(f, 4);
            return f;
        }

        public static void Write(Stream s, XElement e)
        {
            var f = Frame(e);
            s.Write(f, 0, f.Length);
        }
    }

    /// <summary>One client: a reader thread that hands requests to the store, and a writer thread
    /// that drains the outgoing queue (so a slow client never blocks the store's lock).</summary>
    class Connection
    {
        readonly Store store;
        readonly TcpClient client;
        readonly BlockingCollection<byte[]> outgoing = new BlockingCollection<byte[]>();
        public readonly int No;
        public string UserId = "", DeviceId = "", Application = "";
        public readonly Dictionary<string, Monitor> Monitors = new Dictionary<string, Monitor>(StringComparer.OrdinalIgnoreCase);

        public Connection(Store store, TcpClient client, int no) { this.store = store; this.client = client; No = no; }

        public void Start()
        {
            store.Connect(this);
            Program.Log("#" + No + " connected from " + client.Client.RemoteEndPoint);
            new Thread(ReadLoop) { IsBackground = true, Name = "read#" + No }.Start();
            new Thread(WriteLoop) { IsBackground = true, Name = "write#" + No }.Start();
        }

        void ReadLoop()
        {
            try
            {
                var s = client.GetStream();
                while (true)
                {
                    XElement p;
                    try { p = Wire.Read(s); }
                    catch (System.Xml.XmlException ex) { Program.Log("#" + No + " frame skipped, not XML: " + ex.Message); continue; }
                    if (p == null) break;
                    store.Handle(this, p);
                }
            }
            catch (Exception ex) when (ex is IOException || ex is SocketException || ex is ObjectDisposedException)
            {
                Program.Log("#" + No + " " + ex.Message);
            }
            finally
            {
                store.Disconnect(this);
                outgoing.CompleteAdding();
                Program.Log("#" + No + " closed");
            }
        }

        void WriteLoop()
        {
            try
            {
                var s = client.GetStream();
                foreach (var f in outgoing.GetConsumingEnumerable()) s.Write(f, 0, f.Length);
            }
            catch (Exception ex) { Program.Log("#" + No + " write: " + ex.Message); }
            finally { client.Close(); }
        }

        public void Send(XElement packet)
        {
            try { outgoing.Add(Wire.Frame(packet)); }
            catch (InvalidOperationException) { } // closed meanwhile
        }
    }
}

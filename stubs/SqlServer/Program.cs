// Stand-in for Microsoft SQL Server: a TDS server on 127.0.0.1 (MARS through MC-SMP, no TLS) handing each request to MariaDB.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        // Arguments: [port, default 1433] [MariaDB connection string without user, password and database]
        static void Main(string[] args)
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
            string maria = args.Length > 1 ? args[1] : "Server=127.0.0.1;Port=3306";
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine($"Listening on 127.0.0.1:{port}, MariaDB: {maria}");
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new Connection(client, maria).Run()) { IsBackground = true }.Start();
            }
        }
    }

    // One client connection: TDS packets, inside MC-SMP sessions once the client has turned MARS on.
    sealed class Connection
    {
        sealed class Channel { public uint Seq, Recv; public byte Type; public bool Reset; public MemoryStream Msg = new MemoryStream(); }
        readonly TcpClient client; readonly Stream net; readonly Session session;
        readonly Channel plain = new Channel();
        readonly Dictionary<ushort, Channel> smp = new Dictionary<ushort, Channel>();
        byte packetId;

        public Connection(TcpClient c, string maria) { client = c; c.NoDelay = true; net = c.GetStream(); session = new Session(maria); }

        public void Run()
        {
            try
            {
                var h = new byte[16];
                while (Fill(h, 0, 1))
                {
                    if (h[0] == 0x53)
                    {
                        Fill(h, 1, 15);
                        ushort sid = BitConverter.ToUInt16(h, 2);
                        var data = new byte[BitConverter.ToInt32(h, 4) - 16];
                        Fill(data, 0, data.Length);
                        if (h[1] == 0x01) smp[sid] = new Channel();
                        else if (h[1] == 0x04) smp.Remove(sid);
                        else if (h[1] == 0x08 && smp.TryGetValue(sid, out var ch))
                        {
                            ch.Recv = BitConverter.ToUInt32(h, 8);
                            SendSmp(sid, ch, 0x02, Array.Empty<byte>());
                            Packet(data, ch, sid);
                        }
                    }
                    else
                    {
                        Fill(h, 1, 7);
                        var p = new byte[(h[2] << 8) | h[3]];
                        Array.Copy(h, p, 8);
                        Fill(p, 8, p.Length - 8);
                        Packet(p, plain, null);
                    }
                }
            }
            catch (Exception e) when (e is IOException || e is SocketException || e is ObjectDisposedException) { }
            catch (Exception e) { Console.WriteLine(e); }
            finally { session.Dispose(); client.Dispose(); }
        }

        bool Fill(byte[] b, int at, int n)
        {
            for (int r; n > 0; at += r, n -= r)
                if ((r = net.Read(b, at, n)) == 0) return false;
            return true;
        }

        void Packet(byte[] p, Channel ch, ushort? sid)
        {
            if (ch.Msg.Length == 0) { ch.Type = p[0]; ch.Reset = (p[1] & 0x08) != 0; }
            ch.Msg.Write(p, 8, p.Length - 8);
            if ((p[1] & 0x01) == 0) return;
            var msg = ch.Msg.ToArray();
            ch.Msg.SetLength(0);
            var reply = session.Handle(ch.Type, msg, ch.Reset);
            int size = session.PacketSize - 8, at = 0;
            do
            {
                int n = Math.Min(size, reply.Length - at);
                var pk = new byte[n + 8];
                pk[0] = 0x04; pk[1] = (byte)(at + n == reply.Length ? 1 : 0); pk[2] = (byte)((n + 8) >> 8); pk[3] = (byte)(n + 8); pk[6] = ++packetId;
                Array.Copy(reply, at, pk, 8, n);
                if (sid.HasValue) { ch.Seq++; SendSmp(sid.Value, ch, 0x08, pk); } else net.Write(pk);
                at += n;
            } while (at < reply.Length);
        }

        void SendSmp(ushort sid, Channel ch, byte flags, byte[] data)
        {
            var w = new Wr();
            w.Write((byte)0x53); w.Write(flags); w.Write(sid); w.Write(data.Length + 16); w.Write(ch.Seq); w.Write(ch.Recv + 4); w.Write(data);
            net.Write(w.ToArray());
        }
    }
}

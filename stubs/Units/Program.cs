// Stand-in for the networked NC9200 and NC9300 units (devices that cannot be had here).
// Each unit, given as MAC=IP, listens on its own loopback address; the loopback broadcast
// 127.255.255.255 reaches every unit. A unit answers the configurator channel (port 17079),
// the blink port (17072) and the updater protocol (65535) from its own state, to the sender.
// Usage: mono StandInUnits.exe <image folder> MAC=IP [MAC=IP ...]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace StandInUnits
{
    class Unit
    {
        public string Mac;
        public IPAddress Ip;
        public Dictionary<string, string> Factory, Settings;
        public string Firmware = "1.0", AppId = "1", Software;
        public SortedDictionary<int, byte[]> Image = new SortedDictionary<int, byte[]>();
        public Dictionary<int, UdpClient> Sockets = new Dictionary<int, UdpClient>();
    }

    static class Program
    {
        static readonly int[] Ports = { 17079, 17072, 65535 };
        static readonly Encoding Enc = Encoding.GetEncoding(1252);
        static readonly List<Unit> Units = new List<Unit>();
        static string ImageFolder;

        static void Main(string[] args)
        {
            ImageFolder = args[0];
            Directory.CreateDirectory(ImageFolder);
            foreach (string arg in args.Skip(1))
            {
                string[] p = arg.Split('=');
                Unit u = new Unit { Mac = p[0], Ip = IPAddress.Parse(p[1]) };
                u.Software = (p[0].Contains(".") ? "NC9200" : "NC9300") + " stand-in";
                u.Factory = new Dictionary<string, string> { { "IP", p[1] }, { "NM", "255.0.0.0" }, { "GW", "127.0.0.1" },
                    { "SR", "127.0.0.1" }, { "DH", "0" }, { "PR", "1" }, { "NR", (100 + Units.Count + 1).ToString() } };
                u.Settings = new Dictionary<string, string>(u.Factory);
                Units.Add(u);
                foreach (int port in Ports)
                {
                    u.Sockets[port] = new UdpClient(new IPEndPoint(u.Ip, port));
                    Listen(u.Sockets[port], port, new[] { u });
                }
            }
            foreach (int port in Ports)
            {
                UdpClient b = new UdpClient();
                b.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                b.Client.Bind(new IPEndPoint(IPAddress.Parse("127.255.255.255"), port));
                Listen(b, port, Units);
            }
            Console.WriteLine("units ready: " + string.Join(" ", args.Skip(1)));
            Thread.Sleep(Timeout.Infinite);
        }

        static void Listen(UdpClient c, int port, IEnumerable<Unit> units)
        {
            new Thread(() =>
            {
                while (true)
                {
                    IPEndPoint from = null;
                    try
                    {
                        byte[] d = c.Receive(ref from);
                        lock (Units)
                            foreach (Unit u in units)
                            {
                                byte[] reply = port == 17079 ? Config(u, Enc.GetString(d)) : port == 65535 ? Updater(u, d) : Blink(u, Enc.GetString(d));
                                if (reply == null) continue;
                                Log(u, "request " + Printable(d) + " from " + from + ", answer " + Printable(reply));
                                u.Sockets[port].Send(reply, reply.Length, from);
                            }
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine("port " + port + ": " + e.Message);
                    }
                }
            }) { IsBackground = true }.Start();
        }

        static void Log(Unit u, string s)
        {
            Console.WriteLine(u.Mac + " (" + u.Ip + "): " + s);
        }

        static string Printable(byte[] d)
        {
            string s = Enc.GetString(d, 0, Math.Min(d.Length, 40));
            return new string(s.Select(ch => ch < ' ' ? '.' : ch).ToArray()) + (d.Length > 40 ? "... (" + d.Length + " bytes)" : "");
        }

        // The MAC as the configurator compares it: each dotted part of up to three digits loses
        // its leading zeros.
        static string Norm(string mac)
        {
            int v;
            return string.Join(".", mac.Split('.').Select(p => p.Length <= 3 && int.TryParse(p, out v) ? v.ToString() : p));
        }

        static byte[] Answer(int kind, string mac, string text = "")
        {
            return Enc.GetBytes((char)kind + mac + "\x01" + text);
        }

        static byte[] Blink(Unit u, string s)
        {
            if (s == "B0") Log(u, "blinks");
            return null;
        }

        static byte[] Config(Unit u, string s)
        {
            if (s == "EHLO") return Answer(6, u.Mac);
            if (s == "SSHD")
            {
                Log(u, "SSH on");
                return Answer(6, u.Mac);
            }
            int tab = s.IndexOf('\t');
            if (tab < 0 || !s.EndsWith("\x1a")) return null;
            string cmd = s.Substring(0, tab), rest = s.Substring(tab + 1, s.Length - tab - 2);
            if (cmd == "QURY" && rest.Length > 2)
            {
                string mac = rest.Substring(0, rest.Length - 2), key = rest.Substring(rest.Length - 2), value;
                if (Norm(mac) != Norm(u.Mac)) return null;
                return u.Settings.TryGetValue(key, out value) ? Answer(5, mac, key + "=" + value + "\x04") : Answer(5, mac);
            }
            if (cmd == "STOR" && rest.Contains("\x02"))
            {
                string mac = rest.Substring(0, rest.IndexOf('\x02'));
                if (Norm(mac) != Norm(u.Mac)) return null;
                string[][] pairs = rest.Substring(mac.Length + 1).Split('\n').Where(l => l.Contains("=")).Select(l => l.Split(new[] { '=' }, 2)).ToArray();
                IPAddress ip;
                if (pairs.Any(p => new[] { "IP", "NM", "GW", "SR" }.Contains(p[0]) && !(p[1].Split('.').Length == 4 && IPAddress.TryParse(p[1], out ip))))
                    return Answer(0x15, mac);
                foreach (string[] p in pairs)
                    u.Settings[p[0]] = p[1];
                Log(u, "stored " + string.Join(" ", pairs.Select(p => p[0] + "=" + p[1])));
                return Answer(6, mac);
            }
            if (cmd == "ERAS" && Norm(rest) == Norm(u.Mac))
            {
                u.Settings = new Dictionary<string, string>(u.Factory);
                Log(u, "settings erased to factory values");
                return Answer(6, rest);
            }
            return null;
        }

        static byte[] Updater(Unit u, byte[] d)
        {
            string s = Enc.GetString(d), ok = "_[" + u.Mac + "]A";
            if (s == "_?") return Enc.GetBytes(ok);
            if (s.StartsWith("A") && s.Contains("//") && s.Contains("|"))
            {
                if (Norm(s.Substring(1, s.IndexOf("//") - 1)) != Norm(u.Mac)) return null;
                u.Settings["IP"] = s.Substring(s.IndexOf("//") + 2, s.IndexOf('|') - s.IndexOf("//") - 2);
                Log(u, "IP set to " + u.Settings["IP"]);
                return null;
            }
            int close = s.IndexOf(']');
            if (!s.StartsWith("_[") || close < 0 || close + 1 >= s.Length || Norm(s.Substring(2, close - 2)) != Norm(u.Mac)) return null;
            if (s[close + 1] == 'D' && d.Length >= close + 4)
            {
                // Two counter bytes, high first, then the data; a packet sent again replaces itself,
                // and one that does not follow the packets so far stops the upload.
                int n = d[close + 2] * 256 + d[close + 3];
                if (n > u.Image.Count)
                {
                    Log(u, "packet " + n + " out of sequence, upload stopped");
                    return Enc.GetBytes("_[" + u.Mac + "]C");
                }
                u.Image[n] = d.Skip(close + 4).ToArray();
                return Enc.GetBytes(ok);
            }
            int bar = s.IndexOf('|', close);
            switch (bar < 0 ? "" : s.Substring(close + 1, bar - close - 1))
            {
                case "X":
                    return Enc.GetBytes(ok + u.Firmware + "/" + u.AppId + "/" + u.Software + "|" + s.Substring(bar + 1));
                case "Q":
                case "QF":
                case "U":
                case "T":
                    u.Image.Clear();
                    Log(u, "upload readied or dropped");
                    break;
                case "N":
                    byte[] image = u.Image.Values.SelectMany(b => b).ToArray();
                    File.WriteAllBytes(Path.Combine(ImageFolder, u.Mac), image);
                    Log(u, "upload complete, image of " + image.Length + " bytes written");
                    u.Image.Clear();
                    break;
                case "EC":
                    Log(u, "reboots");
                    break;
                case "FR":
                    u.Settings = new Dictionary<string, string>(u.Factory);
                    Log(u, "factory reset");
                    break;
                default:
                    return null;
            }
            return Enc.GetBytes(ok);
        }
    }
}

// Stand-in for the TNC host programs the session forms drive: the ARDOP, VARA (HF and FM) and WINMOR
// TNCs (a command port and the data port above it) and a KISS TNC over TCP, all on 127.0.0.1. Each
// answers the host commands the forms send in the replies they parse, and a call opens a link to the
// remote station: the message-server stand-in's telnet port, where this program logs in with the
// calling station's callsign and then relays the bytes both ways, or another TNC of the same kind in
// this program whose MYCALL is the called station and that listens (peer-to-peer between two copies
// of the program).
// Usage: TncHosts.exe [server=127.0.0.1:8772] [password=CMSTelnet] [ardop=8200[,8210]] [vara=8300[,8310]]
//        [winmor=8500] [kiss=8100[,8110]]      (no TNC named: all four at these ports)
//        TncHosts.exe TCPIP <port> <host>  (the ARDOP TNC program's command line, for the copy the
//        ARDOP session form starts as its TNC: an ARDOP TNC on <port>)
//        TncHosts.exe <host> <port>  (the WINMOR TNC program's command line: a WINMOR TNC on <port>)
// The environment variable TNCHOSTS_SERVER=host:port sets the server's default.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

static class TncHosts
{
    public static string ServerHost = "127.0.0.1";
    public static int ServerPort = 8772;
    // The password the program's own telnet sessions send.
    public static string Password = "CMSTelnet";
    public static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

    static void Main(string[] args)
    {
        var tncs = new List<string>();
        // Started by the ARDOP session form in place of the ARDOP TNC program: TCPIP <port> <host>.
        if (args.Length > 1 && args[0].ToUpperInvariant() == "TCPIP")
        {
            // Two copies of the program on one machine share one stand-in with two ARDOP TNCs: the
            // copy a form starts for a port that one already serves leaves it to that one.
            var probe = new TcpListener(IPAddress.Loopback, int.Parse(args[1]));
            try { probe.Start(); probe.Stop(); }
            catch (SocketException) { Log("ARDOP " + args[1] + " is served by another TNC stand-in"); return; }
            args = new[] { "ardop=" + args[1] };
        }
        // Started by the WINMOR session form in place of the WINMOR TNC program: <host> <port>; as
        // for ARDOP, a port that another stand-in already serves is left to that one.
        else if (args.Length == 2 && args[0].IndexOf('=') < 0)
        {
            var probe = new TcpListener(IPAddress.Loopback, int.Parse(args[1]));
            try { probe.Start(); probe.Stop(); }
            catch (SocketException) { Log("WINMOR " + args[1] + " is served by another TNC stand-in"); return; }
            args = new[] { "winmor=" + args[1] };
        }
        string server = Environment.GetEnvironmentVariable("TNCHOSTS_SERVER");
        if (!string.IsNullOrEmpty(server)) args = new[] { "server=" + server }.Concat(args).ToArray();
        foreach (string arg in args)
        {
            int eq = arg.IndexOf('=');
            string key = (eq < 0 ? arg : arg.Substring(0, eq)).ToLowerInvariant(), value = eq < 0 ? "" : arg.Substring(eq + 1);
            if (key == "server")
            {
                string[] parts = value.Split(':');
                ServerHost = parts[0];
                if (parts.Length > 1) ServerPort = int.Parse(parts[1]);
            }
            else if (key == "password") Password = value;
            else foreach (string port in value.Split(',')) tncs.Add(key + "=" + port);
        }
        if (tncs.Count == 0) tncs.AddRange(new[] { "ardop=8200", "vara=8300", "winmor=8500", "kiss=8100" });
        foreach (string tnc in tncs)
        {
            string kind = tnc.Split('=')[0];
            int port = int.Parse(tnc.Split('=')[1]);
            if (kind == "ardop") new ArdopTnc(port);
            else if (kind == "vara") new VaraTnc(port);
            else if (kind == "winmor") new WinmorTnc(port);
            else if (kind == "kiss") new KissTnc(port);
            else throw new ArgumentException("Unknown TNC: " + kind);
        }
        Log("Remote station: message server at " + ServerHost + ":" + ServerPort);
        Thread.Sleep(Timeout.Infinite);
    }

    public static void Log(string text)
    {
        lock (Latin1) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + text);
    }
}

// One TCP port of a TNC that the host program connects to; a new connection replaces the earlier one.
class HostPort
{
    TcpClient client;
    readonly Action<byte[]> onData;
    readonly Action onOpen, onClosed;

    public HostPort(string name, int port, Action onOpen, Action<byte[]> onData, Action onClosed)
    {
        this.onOpen = onOpen; this.onData = onData; this.onClosed = onClosed;
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        TncHosts.Log(name + " listening on 127.0.0.1:" + port);
        new Thread(() =>
        {
            while (true)
            {
                TcpClient c = listener.AcceptTcpClient();
                c.NoDelay = true;
                TcpClient old = client;
                client = c;
                if (old != null) old.Close();
                TncHosts.Log(name + " host connected");
                if (onOpen != null) onOpen();
                new Thread(() => Read(c)) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();
    }

    void Read(TcpClient c)
    {
        var buffer = new byte[8192];
        try
        {
            Stream s = c.GetStream();
            int n;
            while ((n = s.Read(buffer, 0, buffer.Length)) > 0)
            {
                var data = new byte[n];
                Array.Copy(buffer, data, n);
                onData(data);
            }
        }
        catch (Exception) { }
        c.Close();
        if (client == c)
        {
            client = null;
            if (onClosed != null) onClosed();
        }
    }

    public void Write(byte[] data)
    {
        TcpClient c = client;
        if (c == null) return;
        lock (this)
        {
            try { c.GetStream().Write(data, 0, data.Length); } catch (Exception) { }
        }
    }
}

// The link from a TNC to the remote station.
abstract class Link
{
    public abstract void Send(byte[] data);
    public abstract void Close();
    public virtual void Start() { }
}

// The message-server stand-in's telnet port, logged in as the calling station.
class ServerLink : Link
{
    readonly Tnc owner;
    readonly TcpClient client = new TcpClient();
    readonly Stream stream;

    public ServerLink(Tnc owner, string callsign)
    {
        this.owner = owner;
        client.Connect(TncHosts.ServerHost, TncHosts.ServerPort);
        client.NoDelay = true;
        stream = client.GetStream();
        client.ReceiveTimeout = 10000;
        WaitFor("Callsign :");
        Send(TncHosts.Latin1.GetBytes(callsign + "\r"));
        WaitFor("Password :");
        Send(TncHosts.Latin1.GetBytes(TncHosts.Password + "\r"));
        client.ReceiveTimeout = 0;
    }

    void WaitFor(string prompt)
    {
        var text = new StringBuilder();
        while (!text.ToString().EndsWith(prompt))
        {
            int b = stream.ReadByte();
            if (b < 0) throw new IOException("the message server closed the link");
            text.Append((char)b);
        }
    }

    public override void Start()
    {
        new Thread(() =>
        {
            var buffer = new byte[4096];
            try
            {
                int n, skip = 0;
                bool first = true;
                while ((n = stream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    // The line end of the password prompt is not the remote station's data.
                    while (first && skip < n && (buffer[skip] == 13 || buffer[skip] == 10)) skip++;
                    if (skip == n) { skip = 0; continue; }
                    first = false;
                    var data = new byte[n - skip];
                    Array.Copy(buffer, skip, data, 0, n - skip);
                    skip = 0;
                    owner.FromLink(this, data);
                }
            }
            catch (Exception) { }
            client.Close();
            owner.LinkClosed(this);
        }) { IsBackground = true }.Start();
    }

    public override void Send(byte[] data)
    {
        lock (this)
        {
            try { stream.Write(data, 0, data.Length); } catch (Exception) { }
        }
    }

    public override void Close() { client.Close(); }
}

// One end of a link between two TNCs of this program.
class PeerLink : Link
{
    public PeerLink Other;
    public readonly Tnc Owner;
    public PeerLink(Tnc owner) { Owner = owner; }
    public override void Send(byte[] data) { Other.Owner.FromLink(Other, data); }
    public override void Close() { Other.Owner.LinkClosed(Other); }
}

// What every TNC shares: its station, the one link it holds, and the host's command lines.
abstract class Tnc
{
    static readonly List<Tnc> all = new List<Tnc>();
    protected readonly string Name;
    protected string MyCall = "";
    protected bool Listening;
    Link link;

    protected Tnc(string name)
    {
        Name = name;
        lock (all) all.Add(this);
    }

    protected bool Linked { get { return link != null; } }

    // Links the station to the called one: a listening TNC of the same kind with that MYCALL, else
    // the message server. False when neither answers.
    protected bool Call(string callsign, string target)
    {
        TncHosts.Log(Name + " calling " + target + " as " + callsign);
        Tnc peer;
        lock (all)
        {
            peer = all.Find(t => t != this && t.GetType() == GetType() && t.Listening && t.link == null && BaseCall(t.MyCall) == BaseCall(target));
            if (peer != null)
            {
                var mine = new PeerLink(this);
                var theirs = new PeerLink(peer);
                mine.Other = theirs; theirs.Other = mine;
                link = mine; peer.link = theirs;
            }
        }
        if (peer != null)
        {
            peer.Answer(BaseCall(callsign));
            return true;
        }
        try
        {
            link = new ServerLink(this, BaseCall(callsign));
            return true;
        }
        catch (Exception e)
        {
            TncHosts.Log(Name + " call to " + target + " failed: " + e.Message);
            return false;
        }
    }

    // Lets the link's data flow once the host has been told of the connection.
    protected void StartLink()
    {
        Thread.Sleep(500);
        Link l = link;
        if (l != null) l.Start();
    }

    // Ends the link from this side; the other side hears of it, this host is told by the caller.
    protected void Hangup()
    {
        Link l;
        lock (all) { l = link; link = null; }
        if (l != null) l.Close();
    }

    protected void ToLink(byte[] data)
    {
        Link l = link;
        if (l != null) l.Send(data);
    }

    public void FromLink(Link l, byte[] data)
    {
        if (l == link) ToHost(data);
    }

    public void LinkClosed(Link l)
    {
        bool mine;
        lock (all)
        {
            mine = l == link;
            if (mine) link = null;
        }
        if (mine)
        {
            TncHosts.Log(Name + " link closed by the remote station");
            LinkDown();
        }
    }

    // An incoming call from a peer TNC.
    protected abstract void Answer(string caller);
    protected abstract void ToHost(byte[] data);
    protected abstract void LinkDown();

    public static string BaseCall(string callsign)
    {
        callsign = callsign.Trim().ToUpperInvariant();
        return callsign.EndsWith("-0") ? callsign.Substring(0, callsign.Length - 2) : callsign;
    }

    // Splits the host's bytes into CR-ended command lines.
    protected Action<byte[]> Lines(Action<string> onLine)
    {
        string pending = "";
        return data =>
        {
            pending += TncHosts.Latin1.GetString(data);
            int end;
            while ((end = pending.IndexOfAny(new[] { '\r', '\n' })) >= 0)
            {
                string line = pending.Substring(0, end).Trim();
                pending = pending.Substring(end + 1);
                if (line != "")
                {
                    TncHosts.Log(Name + " < " + line);
                    onLine(line);
                }
            }
        };
    }

    protected static string Word(string[] parts, int index) { return parts.Length > index ? parts[index] : ""; }
}

// The ARDOP TNC: each command is acknowledged by its echo; CONNECTED, NEWSTATE, BUFFER and
// DISCONNECTED report the link. On the data port the host sends blocks as a two-byte big-endian
// length and the bytes, and gets the received bytes as blocks of the same kind tagged "ARQ".
class ArdopTnc : Tnc
{
    readonly HostPort command, data;
    readonly List<byte> received = new List<byte>();
    string bandwidth = "2000";

    public ArdopTnc(int port) : base("ARDOP " + port)
    {
        command = new HostPort(Name + " command", port, null, Lines(Command), Hangup);
        data = new HostPort(Name + " data", port + 1, () => { lock (received) received.Clear(); }, FromHost, null);
    }

    void Reply(string line)
    {
        TncHosts.Log(Name + " > " + line);
        command.Write(TncHosts.Latin1.GetBytes(line + "\r"));
    }

    void Command(string line)
    {
        string[] parts = line.ToUpperInvariant().Split(' ');
        Reply(line.ToUpperInvariant());
        switch (parts[0])
        {
            case "MYCALL": MyCall = Word(parts, 1); break;
            case "LISTEN": Listening = Word(parts, 1) == "TRUE"; break;
            case "ARQBW": bandwidth = new string(Word(parts, 1).TakeWhile(char.IsDigit).ToArray()); break;
            case "ARQCALL":
                string target = Word(parts, 1);
                new Thread(() =>
                {
                    Reply("NEWSTATE CONNECTING");
                    if (!Call(MyCall, target)) { LinkDown(); return; }
                    Reply("CONNECTED " + target + " " + bandwidth);
                    Reply("NEWSTATE IRS");
                    StartLink();
                }) { IsBackground = true }.Start();
                break;
            case "DISCONNECT":
            case "ABORT":
                if (Linked) { Hangup(); LinkDown(); }
                break;
        }
    }

    void FromHost(byte[] bytes)
    {
        lock (received)
        {
            received.AddRange(bytes);
            while (received.Count >= 2)
            {
                int length = received[0] << 8 | received[1];
                if (received.Count < length + 2) break;
                byte[] block = received.GetRange(2, length).ToArray();
                received.RemoveRange(0, length + 2);
                ToLink(block);
                Reply("BUFFER 0");
            }
        }
    }

    // One block a write, with a pause so the host reads each block on its own.
    protected override void ToHost(byte[] bytes)
    {
        for (int offset = 0; offset < bytes.Length; offset += 4000)
        {
            int n = Math.Min(4000, bytes.Length - offset);
            var block = new byte[n + 5];
            block[0] = (byte)((n + 3) >> 8); block[1] = (byte)(n + 3);
            block[2] = (byte)'A'; block[3] = (byte)'R'; block[4] = (byte)'Q';
            Array.Copy(bytes, offset, block, 5, n);
            data.Write(block);
            Thread.Sleep(50);
        }
    }

    protected override void Answer(string caller)
    {
        Reply("CONNECTED " + caller + " " + bandwidth);
        Reply("NEWSTATE IRS");
    }

    protected override void LinkDown()
    {
        Reply("DISCONNECTED");
        Reply("NEWSTATE DISC");
    }
}

// The VARA TNC (HF or FM): each command is answered OK; CONNECTED <caller> <called> <bandwidth>,
// BUFFER and DISCONNECTED report the link; the data port carries the link's bytes as they are. It
// reports no registration, that is, it runs as unregistered.
class VaraTnc : Tnc
{
    readonly HostPort command, data;
    string bandwidth = "2300";

    public VaraTnc(int port) : base("VARA " + port)
    {
        command = new HostPort(Name + " command", port, null, Lines(Command), Hangup);
        data = new HostPort(Name + " data", port + 1, null, FromHost, null);
    }

    void Reply(string line)
    {
        TncHosts.Log(Name + " > " + line);
        command.Write(TncHosts.Latin1.GetBytes(line + "\r"));
    }

    void Command(string line)
    {
        string[] parts = line.ToUpperInvariant().Split(' ');
        Reply("OK");
        switch (parts[0])
        {
            case "MYCALL": MyCall = Word(parts, 1); break;
            case "LISTEN": Listening = Word(parts, 1) == "ON"; break;
            case "CONNECT":
                string caller = Word(parts, 1), target = Word(parts, 2);
                new Thread(() =>
                {
                    if (!Call(caller, target)) { LinkDown(); return; }
                    Reply("CONNECTED " + caller + " " + target + " " + bandwidth);
                    StartLink();
                }) { IsBackground = true }.Start();
                break;
            case "DISCONNECT":
            case "ABORT":
                if (Linked) { Hangup(); LinkDown(); }
                break;
            default:
                if (parts[0].StartsWith("BW")) bandwidth = parts[0].Substring(2);
                break;
        }
    }

    void FromHost(byte[] bytes)
    {
        ToLink(bytes);
        Reply("BUFFER 0");
    }

    protected override void ToHost(byte[] bytes) { data.Write(bytes); }

    protected override void Answer(string caller) { Reply("CONNECTED " + caller + " " + MyCall + " " + bandwidth); }

    protected override void LinkDown() { Reply("DISCONNECTED"); }
}

// The WINMOR TNC: greets the host with CMD and acknowledges each command with CMD, after the value
// for the BW and BUSY queries; CONNECTED, NEWSTATE, BUFFERS and DISCONNECTED report the link; the
// data port carries the link's bytes as they are.
class WinmorTnc : Tnc
{
    readonly HostPort command, data;
    string bandwidth = "1600";
    int bytesIn, bytesOut;

    public WinmorTnc(int port) : base("WINMOR " + port)
    {
        command = new HostPort(Name + " command", port, () => Reply("CMD"), Lines(Command), Hangup);
        data = new HostPort(Name + " data", port + 1, null, FromHost, null);
    }

    void Reply(string line)
    {
        TncHosts.Log(Name + " > " + line);
        command.Write(TncHosts.Latin1.GetBytes(line + "\r"));
    }

    void Command(string line)
    {
        string[] parts = line.ToUpperInvariant().Split(' ');
        switch (parts[0])
        {
            case "MYC": MyCall = Word(parts, 1); break;
            case "LISTEN": Listening = Word(parts, 1) == "TRUE"; break;
            case "BW":
                if (parts.Length > 1) bandwidth = parts[1]; else Reply("BW " + bandwidth);
                break;
            case "BUSY":
                if (parts.Length == 1) Reply("BUSY FALSE");
                break;
            case "CONNECT":
                string target = Word(parts, 1);
                new Thread(() =>
                {
                    Reply("NEWSTATE CONNECTING");
                    if (!Call(MyCall, target)) { LinkDown(); return; }
                    bytesIn = 0; bytesOut = 0;
                    Reply("CONNECTED " + target);
                    Reply("NEWSTATE IRS");
                    StartLink();
                }) { IsBackground = true }.Start();
                break;
            case "DISCONNECT":
            case "DIRTYDISCONNECT":
                if (Linked) { Hangup(); LinkDown(); }
                else Reply("DISCONNECTED");
                break;
        }
        Reply("CMD");
    }

    void Buffers() { Reply("BUFFERS 0 " + bytesIn + " 0 " + bytesOut + " 0"); }

    void FromHost(byte[] bytes)
    {
        ToLink(bytes);
        bytesOut += bytes.Length;
        Buffers();
    }

    protected override void ToHost(byte[] bytes)
    {
        data.Write(bytes);
        bytesIn += bytes.Length;
        Buffers();
    }

    protected override void Answer(string caller)
    {
        bytesIn = 0; bytesOut = 0;
        Reply("CONNECTED " + caller);
        Reply("NEWSTATE IRS");
    }

    protected override void LinkDown()
    {
        Reply("DISCONNECTED");
        Reply("NEWSTATE DISCONNECTED");
    }
}

// A KISS TNC over TCP with the called station behind it: the host's KISS data frames carry AX.25
// (modulo 8), which the stand-in answers as the called station: SABM with UA (or DM when the
// message server does not answer), I frames with RR and their bytes to the link, DISC with UA, a
// poll with RR; the link's bytes go back in I frames, and its end in a DISC.
class KissTnc : Tnc
{
    const byte FEND = 0xC0, FESC = 0xDB, TFEND = 0xDC, TFESC = 0xDD;
    const int RR = 0x01, SABM = 0x2F, UA = 0x63, DISC = 0x43, DM = 0x0F, PF = 0x10;

    readonly HostPort port;
    readonly List<byte> frame = new List<byte>();
    bool escape, connecting;
    int kissPort, vs, vr, va;
    string local = "", remote = "";
    List<string> path = new List<string>();

    // The KISS TNCs of this program share one radio channel: while another one has its host
    // connected, a host's bytes go to that host as they are (peer-to-peer between two copies of the
    // program, whose own AX.25 answers the call) and this TNC answers nothing itself.
    static readonly List<KissTnc> channel = new List<KissTnc>();

    public KissTnc(int tcpPort) : base("KISS " + tcpPort)
    {
        port = new HostPort(Name, tcpPort, () => Listening = true, FromHost, () => { Listening = false; Hangup(); });
        lock (channel) channel.Add(this);
    }

    void FromHost(byte[] bytes)
    {
        List<KissTnc> others;
        lock (channel) others = channel.FindAll(t => t != this && t.Listening);
        foreach (KissTnc other in others) other.port.Write(bytes);
        if (others.Count > 0) return;
        foreach (byte b in bytes)
        {
            if (b == FEND)
            {
                if (frame.Count > 1 && (frame[0] & 0x0F) == 0) Receive(frame[0] >> 4, frame.GetRange(1, frame.Count - 1).ToArray());
                frame.Clear();
                escape = false;
            }
            else if (b == FESC) escape = true;
            else
            {
                frame.Add(escape && b == TFEND ? FEND : escape && b == TFESC ? FESC : b);
                escape = false;
            }
        }
    }

    void Receive(int fromPort, byte[] ax25)
    {
        var calls = new List<string>();
        int i = 0;
        bool command = false;
        while (true)
        {
            if (i + 7 > ax25.Length) return;
            var call = new StringBuilder();
            for (int c = 0; c < 6; c++) call.Append((char)(ax25[i + c] >> 1));
            calls.Add(call.ToString().Trim() + "-" + ((ax25[i + 6] >> 1) & 0x0F));
            if (calls.Count == 1) command = (ax25[i + 6] & 0x80) != 0;
            i += 7;
            if ((ax25[i - 1] & 1) == 1) break;
        }
        if (calls.Count < 2 || i >= ax25.Length) return;
        int control = ax25[i++];
        bool pf = (control & PF) != 0;
        TncHosts.Log(Name + " < " + calls[1] + ">" + calls[0] + " control " + control.ToString("X2"));

        if ((control & 1) == 0)
        {
            // I frame: the bytes after the PID go to the link when they are the next in sequence.
            if (!Linked || calls[1] != remote) { Send(DM | (pf ? PF : 0), false); return; }
            va = control >> 5 & 7;
            if ((control >> 1 & 7) == vr)
            {
                vr = (vr + 1) & 7;
                var info = new byte[Math.Max(0, ax25.Length - i - 1)];
                Array.Copy(ax25, i + 1, info, 0, info.Length);
                ToLink(info);
            }
            Send(RR | vr << 5 | (pf ? PF : 0), false);
        }
        else if ((control & 3) == 1)
        {
            va = control >> 5 & 7;
            if (command && pf) Send(RR | vr << 5 | PF, false);
        }
        else if ((control & ~PF) == SABM)
        {
            if (connecting) return;
            connecting = true;
            Hangup();
            kissPort = fromPort;
            remote = calls[1];
            local = calls[0];
            path = calls.GetRange(2, calls.Count - 2);
            path.Reverse();
            vs = vr = va = 0;
            new Thread(() =>
            {
                if (Call(remote, local))
                {
                    Send(UA | (pf ? PF : 0), false);
                    StartLink();
                }
                else Send(DM | (pf ? PF : 0), false);
                connecting = false;
            }) { IsBackground = true }.Start();
        }
        else if ((control & ~PF) == DISC)
        {
            bool ours = Linked && calls[1] == remote;
            if (ours) Hangup();
            Send((ours ? UA : DM) | (pf ? PF : 0), false);
        }
    }

    // One AX.25 frame from the called station to the host's station over the reversed path.
    void Send(int control, bool command, byte[] info = null)
    {
        var ax25 = new List<byte>();
        var calls = new List<string> { remote, local };
        calls.AddRange(path);
        for (int n = 0; n < calls.Count; n++)
        {
            string[] call = calls[n].Split('-');
            foreach (char c in call[0].PadRight(6)) ax25.Add((byte)(c << 1));
            bool high = n == 0 ? command : n == 1 ? !command : true;
            ax25.Add((byte)(0x60 | int.Parse(call[1]) << 1 | (high ? 0x80 : 0) | (n == calls.Count - 1 ? 1 : 0)));
        }
        ax25.Add((byte)control);
        if (info != null) { ax25.Add(0xF0); ax25.AddRange(info); }
        var kiss = new List<byte> { FEND, (byte)(kissPort << 4) };
        foreach (byte b in ax25)
        {
            if (b == FEND) { kiss.Add(FESC); kiss.Add(TFEND); }
            else if (b == FESC) { kiss.Add(FESC); kiss.Add(TFESC); }
            else kiss.Add(b);
        }
        kiss.Add(FEND);
        TncHosts.Log(Name + " > " + local + ">" + remote + " control " + control.ToString("X2") + (info == null ? "" : " " + info.Length + " bytes"));
        port.Write(kiss.ToArray());
    }

    // I frames of up to 128 bytes, at most 7 unacknowledged; the last of a block polls for the RR.
    protected override void ToHost(byte[] bytes)
    {
        for (int offset = 0; offset < bytes.Length; offset += 128)
        {
            DateTime limit = DateTime.Now.AddSeconds(30);
            while (((vs - va) & 7) >= 7 && Linked && DateTime.Now < limit) Thread.Sleep(20);
            int n = Math.Min(128, bytes.Length - offset);
            var info = new byte[n];
            Array.Copy(bytes, offset, info, 0, n);
            Send(vr << 5 | vs << 1 | (offset + n == bytes.Length ? PF : 0), true, info);
            vs = (vs + 1) & 7;
        }
    }

    protected override void Answer(string caller) { }

    protected override void LinkDown() { Send(DISC | PF, true); }
}

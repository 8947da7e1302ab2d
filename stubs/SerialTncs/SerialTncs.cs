// Stand-in for the serial TNCs the session forms drive, on 127.0.0.1 TCP ports:
// - scs: the SCS PTC, its text command mode ("cmd: " prompts, "pac: " after PAC) and its host
//   mode: with CRC after JHOST4 (WA8DED frames AA AA, channel, code, length, data, CRC-CCITT; AA
//   stuffed as AA 00), as the Pactor form drives it over TCP (port "(TCP/IP)": every FF byte
//   doubled on the wire), or plain after JHOST1 (channel, code, length, data), as the packet form
//   drives it through a serial port (a pseudo-terminal linked by socat, as for the Kantronics);
//   scsserial: the same PTC with FF not doubled, for the Pactor form on a serial port. The
//   link's bytes come back as data frames when the host polls with G, its connect and disconnect
//   as link messages, its state as the status frames on channel 254. A call to the MYCALL of
//   another SCS host of this stand-in in host mode with CRC links the two TNCs (peer to peer).
// - kantronics: a Kantronics TNC's host mode (FEND-framed: type C command, D data, S report; port
//   and stream bytes; FESC escapes), entered by "IN HOST" and RESET in command mode. The packet
//   form reaches it through a serial port: a pseudo-terminal that socat links to this TCP port,
//   e.g. socat pty,link=/tmp/ttyKPC,raw,echo=0 tcp:127.0.0.1:8400 (with ptylines.so preloaded,
//   see ptylines.c).
// - timewave: an AEA/Timewave TNC's host mode (SOH, type, text or data, ETB; DLE before a SOH, DLE
//   or ETB in the data), entered by HOST ON in command mode; reached through a pseudo-terminal like
//   the Kantronics. A command is answered by its mnemonic (with the value when it asks for one:
//   HOST is $01, CO alone gives the link status), sent data by an XX link report, a connect by
//   the CONNECTED or DISCONNECTED report.
// - pklink: a Timewave PK-Link ARDOP TNC: text commands (each answered by CMD) until JHOST4, then
//   host mode with CRC frames as the SCS's (AA AA, channel, code, length, data, CRC; AA stuffed as
//   AA 00): commands on channel 32 are answered by their echo; G on channel 255 names the channel
//   with something waiting (33 for link messages, before 34 for data), G on 32 gets the link
//   messages (NEWSTATE, CONNECTED, DISCONNECTED, BUFFER) as CR-ended lines, G on 33 the link's
//   bytes (code 7: two length bytes, "ARQ", the bytes); data on channel 33 goes to the link. A
//   host frame JHOST0 ends host mode. A call to the MYCALL of another PK-Link host of this
//   stand-in links the two TNCs (peer to peer). Reached through a pseudo-terminal like the
//   Kantronics.
// A connect request opens a link to the remote station, the message-server stand-in's telnet
// port, logged in as the TNC's MYCALL.
// Usage: SerialTncs.exe [server=127.0.0.1:8772] [password=CMSTelnet] [scs=3000] [scsserial=3001] [kantronics=8400]
//        [timewave=8410] [pklink=8420]
// The environment variable TNCHOSTS_SERVER=host:port sets the server's default.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

static class SerialTncs
{
    public static string ServerHost = "127.0.0.1";
    public static int ServerPort = 8772;
    public static string Password = "CMSTelnet";
    public static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

    static void Main(string[] args)
    {
        var tncs = new List<string>();
        string server = Environment.GetEnvironmentVariable("TNCHOSTS_SERVER");
        var all = new List<string>();
        if (!string.IsNullOrEmpty(server)) all.Add("server=" + server);
        all.AddRange(args);
        foreach (string arg in all)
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
            else tncs.Add(key + "=" + value);
        }
        if (tncs.Count == 0) tncs.AddRange(new[] { "scs=3000", "scsserial=3001", "kantronics=8400", "timewave=8410", "pklink=8420" });
        foreach (string tnc in tncs)
        {
            string kind = tnc.Split('=')[0];
            int port = int.Parse(tnc.Split('=')[1]);
            if (kind == "scs") Listen(port, c => new ScsTnc(c, true).Run());
            else if (kind == "scsserial") Listen(port, c => new ScsTnc(c, false).Run());
            else if (kind == "kantronics") Listen(port, c => new KantronicsTnc(c).Run());
            else if (kind == "timewave") Listen(port, c => new TimewaveTnc(c).Run());
            else if (kind == "pklink") Listen(port, c => new PkLinkTnc(c).Run());
            else throw new ArgumentException("Unknown TNC: " + kind);
            Log(kind + " TNC listening on 127.0.0.1:" + port);
        }
        Log("Remote station: message server at " + ServerHost + ":" + ServerPort);
        Thread.Sleep(Timeout.Infinite);
    }

    // Each host that connects gets a TNC of its own.
    static void Listen(int port, Action<TcpClient> serve)
    {
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        new Thread(() =>
        {
            while (true)
            {
                TcpClient c = listener.AcceptTcpClient();
                c.NoDelay = true;
                new Thread(() => serve(c)) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();
    }

    public static string BaseCall(string callsign)
    {
        callsign = callsign.Trim().ToUpperInvariant();
        return callsign.EndsWith("-0") ? callsign.Substring(0, callsign.Length - 2) : callsign;
    }

    public static void Log(string text)
    {
        lock (Latin1) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + text);
    }
}

// The remote station: the message-server stand-in's telnet port, logged in as the calling station.
class ServerLink
{
    readonly TcpClient client = new TcpClient();
    readonly Stream stream;

    public ServerLink(string callsign)
    {
        client.Connect(SerialTncs.ServerHost, SerialTncs.ServerPort);
        client.NoDelay = true;
        stream = client.GetStream();
        client.ReceiveTimeout = 10000;
        WaitFor("Callsign :");
        Send(SerialTncs.Latin1.GetBytes(callsign + "\r"));
        WaitFor("Password :");
        Send(SerialTncs.Latin1.GetBytes(SerialTncs.Password + "\r"));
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

    // Hands the station's bytes on until it closes the link, then calls closed.
    public void Start(Action<byte[]> received, Action closed)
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
                    received(data);
                }
            }
            catch (Exception) { }
            client.Close();
            closed();
        }) { IsBackground = true }.Start();
    }

    public void Send(byte[] data)
    {
        lock (this)
        {
            try { stream.Write(data, 0, data.Length); } catch (Exception) { }
        }
    }

    public void Close() { client.Close(); }
}

// What the four TNCs share: the host's connection, read a byte at a time in command or in host
// mode, its MYCALL and the one link to the remote station.
abstract class SerialTnc
{
    static readonly List<SerialTnc> all = new List<SerialTnc>();
    protected readonly string Name;
    readonly TcpClient host;
    readonly Stream stream;
    protected bool hostMode;
    protected string myCall = "";
    protected readonly StringBuilder line = new StringBuilder();
    protected readonly List<byte> frame = new List<byte>();
    protected ServerLink link;

    protected SerialTnc(string name, TcpClient host)
    {
        Name = name;
        this.host = host;
        stream = host.GetStream();
        lock (all) all.Add(this);
        SerialTncs.Log(name + " host connected");
    }

    public void Run()
    {
        var buffer = new byte[4096];
        try
        {
            int n;
            while ((n = stream.Read(buffer, 0, buffer.Length)) > 0)
                for (int i = 0; i < n; i++) Byte(buffer[i]);
        }
        catch (Exception) { }
        SerialTncs.Log(Name + " host closed the port");
        lock (all) all.Remove(this);
        Hangup(false);
        host.Close();
    }

    protected virtual void Byte(byte b)
    {
        if (hostMode) HostByte(b); else TextByte(b);
    }

    protected abstract void TextByte(byte b);
    protected abstract void HostByte(byte b);

    protected void Write(byte[] data)
    {
        lock (stream)
        {
            try { stream.Write(data, 0, data.Length); } catch (Exception) { }
        }
    }

    // A command line: the printable bytes until one of the end bytes; at its end the line, trimmed,
    // else null.
    protected string Line(byte b, string ends)
    {
        if (ends.IndexOf((char)b) < 0)
        {
            if (b >= 32 && b < 127) line.Append((char)b);
            return null;
        }
        string text = line.ToString().Trim();
        line.Length = 0;
        return text;
    }

    // A connect request: the call runs on a thread of its own, the command is answered at once.
    protected void StartCall(string target)
    {
        new Thread(() => Call(target)) { IsBackground = true }.Start();
    }

    protected abstract void Call(string target);

    // For a peer-to-peer link: another TNC of this kind in host mode, free for a link, whose MYCALL
    // is the called station.
    protected T Station<T>(string target, Func<T, bool> free) where T : SerialTnc
    {
        lock (all) return (T)all.Find(t => t != this && t is T && t.hostMode && free((T)t) && SerialTncs.BaseCall(t.myCall) == SerialTncs.BaseCall(target));
    }

    // Opens the link to the remote station, logged in as MYCALL; null when it does not answer.
    protected ServerLink Dial(string target)
    {
        try { return new ServerLink(SerialTncs.BaseCall(myCall)); }
        catch (Exception e)
        {
            SerialTncs.Log(Name + " call to " + target + " failed: " + e.Message);
            return null;
        }
    }

    // Once the host has heard of the link: the remote station's bytes go to FromLink until the
    // station closes the link, which ends it.
    protected void Relay(ServerLink l)
    {
        l.Start(FromLink, () =>
        {
            if (link != l) return;
            SerialTncs.Log(Name + " link closed by the remote station");
            Hangup(true);
        });
    }

    protected abstract void FromLink(byte[] data);

    protected void ToLink(byte[] data)
    {
        ServerLink l = link;
        if (l != null) l.Send(data);
    }

    // Ends the link to the remote station: true when there was one.
    protected bool Drop()
    {
        ServerLink l = link;
        link = null;
        if (l == null) return false;
        l.Close();
        return true;
    }

    // Ends the link; the host hears of it when report is set.
    protected virtual void Hangup(bool report)
    {
        if (Drop() && report) LinkDown();
    }

    // Tells the host that the link has ended.
    protected abstract void LinkDown();

    // The parts of at most size bytes that data goes in.
    protected static IEnumerable<byte[]> Parts(byte[] data, int size)
    {
        for (int offset = 0; offset < data.Length; offset += size) yield return Sub(data, offset, Math.Min(size, data.Length - offset));
    }

    protected static byte[] Sub(byte[] data, int offset, int length)
    {
        var part = new byte[length];
        Array.Copy(data, offset, part, 0, length);
        return part;
    }

    // The host frames with CRC of the SCS and the PK-Link: AA AA, then channel, code, length and
    // length+1 bytes, then the CRC; after the header an AA is followed by a stuffed 00.
    bool stuffed;

    // Reads a frame's bytes after its AA AA: the whole frame once it is in and its CRC holds, else null.
    protected byte[] CrcFrameByte(byte b)
    {
        if (stuffed)
        {
            stuffed = false;
            if (b == 0) return null;
        }
        stuffed = b == 0xAA;
        frame.Add(b);
        if (frame.Count < 5 || frame.Count != frame[4] + 8) return null;
        byte[] f = frame.ToArray();
        frame.Clear();
        stuffed = false;
        if (Crc(f, 2, f.Length - 4) == (f[f.Length - 2] | f[f.Length - 1] << 8)) return f;
        SerialTncs.Log(Name + " frame with a bad CRC");
        return null;
    }

    static int Crc(byte[] data, int offset, int length)
    {
        int crc = 0xFFFF;
        for (int i = offset; i < offset + length; i++)
        {
            int value = data[i];
            for (int bit = 0; bit < 8; bit++)
            {
                crc = ((crc ^ value) & 1) != 0 ? (crc >> 1) ^ 0x8408 : crc >> 1;
                value >>= 1;
            }
        }
        return ~crc & 0xFFFF;
    }

    // A reply frame's body: channel and code 0 alone, codes 1 to 5 with a 00-ended text, higher
    // codes with a length byte and data.
    protected static byte[] Body(int channel, int code, byte[] data)
    {
        var body = new List<byte> { (byte)channel, (byte)code };
        if (code >= 1 && code <= 5) { body.AddRange(data); body.Add(0); }
        else if (code > 5) { body.Add((byte)(data.Length - 1)); body.AddRange(data); }
        return body.ToArray();
    }

    // Sends a body as a frame with CRC; doubledFF: every FF doubled on the wire as well.
    protected void WriteCrcFrame(byte[] body, bool doubledFF)
    {
        int crc = Crc(body, 0, body.Length);
        var wire = new List<byte> { 0xAA, 0xAA };
        foreach (byte x in new List<byte>(body) { (byte)(crc & 0xFF), (byte)(crc >> 8) })
        {
            wire.Add(x);
            if (x == 0xAA) wire.Add(0);
            if (x == 0xFF && doubledFF) wire.Add(0xFF);
        }
        Write(wire.ToArray());
    }
}

// The SCS PTC over TCP.
class ScsTnc : SerialTnc
{
    bool crc, pac, escape, lastFF;
    readonly bool doubledFF;
    string remoteCall = "";
    bool connected;
    ScsTnc peer;
    // What the host fetches with G on channel 31: the echo of the data it sent first (a PTC reports
    // sent data before the answer to it, or the end of the link, can arrive), then link messages,
    // then received data.
    readonly Queue<string> messages = new Queue<string>();
    readonly Queue<byte[]> received = new Queue<byte[]>();
    readonly Queue<byte[]> echoes = new Queue<byte[]>();

    public ScsTnc(TcpClient host, bool doubledFF) : base("SCS", host)
    {
        this.doubledFF = doubledFF;
    }

    protected override void Byte(byte b)
    {
        // Over TCP a doubled FF is one FF.
        if (b == 0xFF && lastFF && crc && doubledFF) { lastFF = false; return; }
        lastFF = b == 0xFF;
        base.Byte(b);
    }

    // Command mode: every line gets the prompt, but for a line after ESC (a command of the packet
    // terminal); JHOST4 or JHOST1 starts host mode.
    protected override void TextByte(byte b)
    {
        if (b == 27)
        {
            line.Length = 0;
            escape = true;
            return;
        }
        string text = Line(b, "\r");
        if (text == null) return;
        bool prompt = !escape;
        escape = false;
        SerialTncs.Log("SCS < " + text);
        string upper = text.ToUpperInvariant();
        if (upper.StartsWith("MYCALL ")) myCall = text.Substring(7).Trim();
        if (upper == "JHOST4" || upper == "JHOST1")
        {
            hostMode = true;
            crc = upper == "JHOST4";
            frame.Clear();
            return;
        }
        if (upper == "PAC") pac = true;
        if (upper == "QUIT") pac = false;
        if (prompt) Write(SerialTncs.Latin1.GetBytes(pac ? "\r\npac: " : "\r\ncmd: "));
    }

    // Host mode: AA AA, then channel, code, length and length+1 bytes, then the CRC; after the
    // header an AA is followed by a stuffed 00.
    protected override void HostByte(byte b)
    {
        if (!crc)
        {
            frame.Add(b);
            if (frame.Count >= 3 && frame.Count == frame[2] + 4)
            {
                byte[] p = frame.ToArray();
                frame.Clear();
                Frame(p[0], p[1] == 0, Sub(p, 3, p[2] + 1));
            }
            return;
        }
        if (frame.Count < 2)
        {
            if (b == 0xAA) frame.Add(b); else frame.Clear();
            return;
        }
        byte[] f = CrcFrameByte(b);
        if (f != null) Frame(f[2], (f[3] & 0x7F) == 0, Sub(f, 5, f[4] + 1));
    }

    // Sends one reply frame, with CRC after JHOST4.
    void Reply(int channel, int code, byte[] data)
    {
        byte[] body = Body(channel, code, data);
        if (crc) WriteCrcFrame(body, doubledFF); else Write(body);
    }

    void Reply(int channel, int code, string text) { Reply(channel, code, SerialTncs.Latin1.GetBytes(text)); }

    void Frame(int channel, bool isData, byte[] data)
    {
        if (isData)
        {
            ScsTnc p = peer;
            if (connected) ToLink(data);
            if (p != null) p.FromLink(data);
            // The packet host counts what it sent itself; only the Pactor host is echoed.
            if (crc) lock (messages) echoes.Enqueue(data);
            Reply(channel, 0, "");
            return;
        }
        string command = SerialTncs.Latin1.GetString(data).Trim();
        if (command != "G" && command != "G3" && command != "L") SerialTncs.Log("SCS < #" + channel + " " + command);
        string upper = command.ToUpperInvariant();
        if (channel == 254)
        {
            // Status: ARQ traffic while linked, standby otherwise; level 3, speed 2, no offset.
            Reply(254, 7, new byte[] { (byte)(connected ? 0x22 : 0x00), 3, 2, 0x80 });
            return;
        }
        if (upper == "JHOST0")
        {
            Reply(channel, 0, "");
            hostMode = false;
            return;
        }
        if (channel == 0 || channel > 31) { Reply(channel, 0, ""); return; }
        if (upper == "G")
        {
            lock (messages)
            {
                if (echoes.Count > 0) { Reply(channel, 8, echoes.Dequeue()); return; }
                if (messages.Count > 0) { Reply(channel, 3, "(" + channel + ") " + messages.Dequeue()); return; }
                if (received.Count > 0) { Reply(channel, 7, received.Dequeue()); return; }
            }
            Reply(channel, 0, "");
        }
        else if (upper == "L") Reply(channel, 1, "0 0 0 0 0 0");
        else if (upper.StartsWith("C "))
        {
            Reply(channel, 0, "");
            StartCall(command.Substring(2).Trim().TrimStart('%', '!').ToUpperInvariant());
        }
        else if (upper == "D" || upper == "DD" || upper == "#DD")
        {
            Reply(channel, 0, "");
            Hangup(true);
        }
        else
        {
            if (upper.StartsWith("I") && !upper.StartsWith("I ") && command.Length > 1) myCall = command.Substring(1).Trim();
            Reply(channel, 0, "");
        }
    }

    protected override void Call(string target)
    {
        SerialTncs.Log("SCS calling " + target + " as " + myCall);
        ScsTnc other = Station<ScsTnc>(target, t => t.crc && !t.connected);
        if (other != null)
        {
            peer = other;
            other.peer = this;
            other.remoteCall = SerialTncs.BaseCall(myCall);
            other.connected = true;
            lock (other.messages) other.messages.Enqueue("CONNECTED to " + other.remoteCall);
            remoteCall = target;
            connected = true;
            lock (messages) messages.Enqueue("CONNECTED to " + target);
            return;
        }
        ServerLink l = Dial(target);
        if (l == null)
        {
            lock (messages) messages.Enqueue("DISCONNECTED fm " + target);
            return;
        }
        remoteCall = target;
        link = l;
        connected = true;
        lock (messages) messages.Enqueue("CONNECTED to " + target);
        Relay(l);
    }

    // The link's bytes, fetched by the host with G.
    protected override void FromLink(byte[] data)
    {
        lock (messages)
            foreach (byte[] part in Parts(data, 256)) received.Enqueue(part);
    }

    // Ends the link (a linked peer hears of it too); the host hears of it with its next G.
    protected override void Hangup(bool report)
    {
        ScsTnc p = peer;
        peer = null;
        Drop();
        if (p != null && p.connected)
        {
            p.peer = null;
            p.connected = false;
            p.LinkDown();
        }
        if (connected && report) LinkDown();
        connected = false;
    }

    protected override void LinkDown()
    {
        lock (messages) messages.Enqueue("DISCONNECTED fm " + remoteCall);
    }
}

// The Kantronics TNC in host mode.
class KantronicsTnc : SerialTnc
{
    const byte FEND = 0xC0, FESC = 0xDB, TFEND = 0xDC, TFESC = 0xDD;
    bool hostInterface;

    public KantronicsTnc(TcpClient host) : base("Kantronics", host) { }

    // Command mode: each line (or the autobaud *) gets the prompt; RESET after INTFACE HOST comes
    // back in host mode, shown by two FENDs.
    protected override void TextByte(byte b)
    {
        string text = Line(b, "\r*");
        if (text == null) return;
        text = text.ToUpperInvariant();
        SerialTncs.Log("Kantronics < " + text);
        string[] words = text.Split(' ');
        if (words[0] == "MYCALL" && words.Length > 1) myCall = words[1];
        if ((words[0] == "IN" || words[0] == "INTFACE") && words.Length > 1) hostInterface = words[1] == "HOST";
        if (text == "RESET" && hostInterface)
        {
            hostMode = true;
            frame.Clear();
            Write(new[] { FEND, FEND });
        }
        else Write(SerialTncs.Latin1.GetBytes("\r\ncmd:"));
    }

    protected override void HostByte(byte b)
    {
        if (b != FEND) { frame.Add(b); return; }
        if (frame.Count == 0) return;
        byte[] f = frame.ToArray();
        frame.Clear();
        if (f.Length == 1 && f[0] == 0x71)
        {
            SerialTncs.Log("Kantronics < exit host mode");
            hostMode = false;
            return;
        }
        if (f.Length < 3) return;
        var payload = new List<byte>();
        for (int i = 3; i < f.Length; i++)
        {
            if (f[i] == FESC && i + 1 < f.Length) { i++; payload.Add(f[i] == TFEND ? FEND : f[i] == TFESC ? FESC : f[i]); }
            else payload.Add(f[i]);
        }
        if (f[0] == 'D') ToLink(payload.ToArray());
        else if (f[0] == 'C') Command(SerialTncs.Latin1.GetString(payload.ToArray()).Trim());
    }

    void Frame(char type, byte[] data)
    {
        var wire = new List<byte> { FEND, (byte)type, (byte)'1', (byte)(type == 'D' ? 'A' : '0') };
        foreach (byte x in data)
        {
            if (x == FEND) { wire.Add(FESC); wire.Add(TFEND); }
            else if (x == FESC) { wire.Add(FESC); wire.Add(TFESC); }
            else wire.Add(x);
        }
        wire.Add(FEND);
        Write(wire.ToArray());
    }

    void Report(string text)
    {
        SerialTncs.Log("Kantronics > " + text);
        Frame('S', SerialTncs.Latin1.GetBytes(text));
    }

    void Command(string command)
    {
        string upper = command.ToUpperInvariant();
        if (upper == "S")
        {
            // The status the host asks for: the room in the transmit buffer.
            Frame('C', SerialTncs.Latin1.GetBytes("FREE BYTES 1500/1500\r\n"));
            return;
        }
        SerialTncs.Log("Kantronics < " + command);
        if (upper.StartsWith("C ")) StartCall(upper.Substring(2).Trim().Split(' ')[0]);
        else if (upper == "D") Hangup(true);
    }

    protected override void Call(string target)
    {
        ServerLink l = Dial(target);
        if (l == null)
        {
            Report("*** retry count exceeded\r\n*** DISCONNECTED");
            return;
        }
        link = l;
        Report("*** CONNECTED to " + target);
        Relay(l);
    }

    protected override void FromLink(byte[] data)
    {
        foreach (byte[] part in Parts(data, 256)) Frame('D', part);
    }

    protected override void LinkDown() { Report("*** DISCONNECTED"); }
}

// The AEA/Timewave TNC in host mode.
class TimewaveTnc : SerialTnc
{
    const byte SOH = 0x01, DLE = 0x10, ETB = 0x17;
    bool escaped, inFrame;

    public TimewaveTnc(TcpClient host) : base("Timewave", host) { }

    // Command mode: each line, the autobaud * and Ctrl-C get the prompt; HOST ON starts host mode.
    protected override void TextByte(byte b)
    {
        string text = Line(b, "\r*\x03");
        if (text == null) return;
        text = text.ToUpperInvariant();
        SerialTncs.Log("Timewave < " + text);
        string[] words = text.Split(' ');
        if (words[0] == "MYCALL" && words.Length > 1) myCall = words[1];
        if (text == "HOST ON")
        {
            hostMode = true;
            inFrame = false;
            return;
        }
        Write(SerialTncs.Latin1.GetBytes("\r\ncmd:"));
    }

    protected override void HostByte(byte b)
    {
        if (!escaped && b == DLE) { escaped = true; return; }
        if (!escaped && b == SOH) { inFrame = true; frame.Clear(); return; }
        if (!escaped && b == ETB)
        {
            if (inFrame && frame.Count > 0) Frame(frame[0], frame.GetRange(1, frame.Count - 1).ToArray());
            inFrame = false;
            return;
        }
        escaped = false;
        if (inFrame) frame.Add(b);
    }

    void Send(byte type, byte[] data)
    {
        var wire = new List<byte> { SOH, type };
        foreach (byte x in data)
        {
            if (x == SOH || x == DLE || x == ETB) wire.Add(DLE);
            wire.Add(x);
        }
        wire.Add(ETB);
        Write(wire.ToArray());
    }

    void Send(byte type, string text) { Send(type, SerialTncs.Latin1.GetBytes(text)); }

    void Frame(byte type, byte[] data)
    {
        if (type == 0x20)
        {
            ToLink(data);
            Send(0x5F, "XX");
            return;
        }
        if (type != 0x4F) return;
        string command = SerialTncs.Latin1.GetString(data).Trim().ToUpperInvariant();
        string mnemonic = command.Length > 2 ? command.Substring(0, 2) : command;
        if (command == "CO")
        {
            // The link status: no frames outstanding, no retries.
            Send(0x4F, "CO  00  ");
            return;
        }
        SerialTncs.Log("Timewave < " + command);
        if (command == "HON")
        {
            hostMode = false;
            return;
        }
        Send(0x4F, command == "HO" ? "HO$01" : mnemonic);
        if (mnemonic == "CO") StartCall(command.Substring(2).Trim().Split(' ')[0]);
        else if (mnemonic == "DI") Hangup(true);
    }

    void Report(string text)
    {
        SerialTncs.Log("Timewave > " + text);
        Send(0x50, text);
    }

    protected override void Call(string target)
    {
        ServerLink l = Dial(target);
        if (l == null)
        {
            LinkDown();
            return;
        }
        link = l;
        Report("CONNECTED to " + target);
        Relay(l);
    }

    protected override void FromLink(byte[] data)
    {
        foreach (byte[] part in Parts(data, 128)) Send(0x30, part);
    }

    protected override void LinkDown() { Report("DISCONNECTED"); }
}

// The Timewave PK-Link ARDOP TNC.
class PkLinkTnc : SerialTnc
{
    // A call to the MYCALL of another PK-Link host of this stand-in links the two TNCs instead.
    PkLinkTnc peer;
    string bandwidth = "2000";
    // What the host fetches with G: link messages on channel 32, the link's bytes on channel 33.
    readonly Queue<string> messages = new Queue<string>();
    readonly Queue<byte[]> received = new Queue<byte[]>();

    public PkLinkTnc(TcpClient host) : base("PK-Link", host) { }

    // A host frame (AA AA ...) is read in either mode; other bytes are text command lines.
    protected override void Byte(byte b)
    {
        if (frame.Count >= 2) HostByte(b);
        else if (b == 0xAA) frame.Add(b);
        else
        {
            frame.Clear();
            TextByte(b);
        }
    }

    protected override void TextByte(byte b)
    {
        string text = Line(b, "\r");
        if (text == null) return;
        SerialTncs.Log("PK-Link < " + text);
        if (text.ToUpperInvariant().StartsWith("MYCALL ")) myCall = text.Substring(7).Trim();
        if (text.ToUpperInvariant() == "JHOST4") { hostMode = true; return; }
        Write(SerialTncs.Latin1.GetBytes("CMD\r"));
    }

    protected override void HostByte(byte b)
    {
        byte[] f = CrcFrameByte(b);
        if (f != null) Frame(f[2], f[3] & 0x7F, Sub(f, 5, f[4] + 1));
    }

    // Code 0 alone, code 1 with a 00-ended text, code 7 with a length byte and data; CRC, AA stuffed.
    void Reply(int channel, int code, byte[] data) { WriteCrcFrame(Body(channel, code, data), false); }

    void Message(string text)
    {
        SerialTncs.Log("PK-Link > " + text);
        lock (messages) messages.Enqueue(text);
    }

    void Frame(int channel, int code, byte[] data)
    {
        string command = SerialTncs.Latin1.GetString(data).Trim();
        if (channel == 33 && code == 0)
        {
            PkLinkTnc p = peer;
            ToLink(data);
            if (p != null) p.FromLink(data);
            Reply(33, 0, new byte[0]);
            Message("BUFFER 0");
            return;
        }
        if (command == "JHOST0")
        {
            SerialTncs.Log("PK-Link < JHOST0");
            if (hostMode) Reply(channel, 0, new byte[0]);
            hostMode = false;
            return;
        }
        if (!hostMode) return;
        lock (messages)
        {
            if (command == "G" && channel == 255)
            {
                // Link messages go first, so the host hears of a link before its data.
                if (messages.Count > 0) Reply(255, 1, new byte[] { 33 });
                else if (received.Count > 0) Reply(255, 1, new byte[] { 34 });
                else Reply(255, 0, new byte[0]);
                return;
            }
            if (command == "G" && channel == 33)
            {
                if (received.Count == 0) { Reply(33, 0, new byte[0]); return; }
                byte[] bytes = received.Dequeue();
                var block = new byte[bytes.Length + 5];
                block[0] = (byte)(bytes.Length + 3); block[1] = (byte)((bytes.Length + 3) >> 8);
                block[2] = (byte)'A'; block[3] = (byte)'R'; block[4] = (byte)'Q';
                Array.Copy(bytes, 0, block, 5, bytes.Length);
                Reply(33, 7, block);
                return;
            }
            if (command == "G")
            {
                var text = new StringBuilder();
                while (messages.Count > 0) text.Append(messages.Dequeue() + "\r");
                if (text.Length > 0) Reply(channel, 1, SerialTncs.Latin1.GetBytes(text.ToString())); else Reply(channel, 0, new byte[0]);
                return;
            }
        }
        if (channel != 32) { Reply(channel, 0, new byte[0]); return; }
        SerialTncs.Log("PK-Link < " + command);
        string[] words = command.ToUpperInvariant().Split(' ');
        Reply(32, 1, SerialTncs.Latin1.GetBytes(command.ToUpperInvariant() + "\r"));
        if (words[0] == "MYCALL" && words.Length > 1) myCall = words[1];
        else if (words[0] == "ARQBW" && words.Length > 1) bandwidth = words[1].Replace("MAX", "");
        else if (words[0] == "ARQCALL" && words.Length > 1) StartCall(words[1]);
        else if (words[0] == "DISCONNECT" || words[0] == "ABORT")
        {
            // What the link brought in is dropped with it.
            lock (messages) received.Clear();
            Hangup(true);
        }
    }

    protected override void Call(string target)
    {
        Message("NEWSTATE CONNECTING");
        PkLinkTnc other = Station<PkLinkTnc>(target, t => t.link == null && t.peer == null);
        if (other != null)
        {
            peer = other;
            other.peer = this;
            other.Message("NEWSTATE IRS");
            other.Message("CONNECTED " + SerialTncs.BaseCall(myCall) + " " + bandwidth);
            Message("NEWSTATE ISS");
            Message("CONNECTED " + target + " " + bandwidth);
            return;
        }
        ServerLink l = Dial(target);
        if (l == null)
        {
            LinkDown();
            return;
        }
        link = l;
        Message("NEWSTATE ISS");
        Message("CONNECTED " + target + " " + bandwidth);
        Relay(l);
    }

    // The link's bytes, fetched by the host with G on channel 33.
    protected override void FromLink(byte[] data)
    {
        lock (messages)
            foreach (byte[] part in Parts(data, 250)) received.Enqueue(part);
    }

    // Ends the link (a linked peer hears of it too); the host hears of it with its next G.
    protected override void Hangup(bool report)
    {
        PkLinkTnc p = peer;
        peer = null;
        if (p == null)
        {
            base.Hangup(report);
            return;
        }
        link = null;
        p.peer = null;
        p.LinkDown();
        if (report) LinkDown();
    }

    protected override void LinkDown()
    {
        Message("DISCONNECTED");
        Message("NEWSTATE DISC");
    }
}

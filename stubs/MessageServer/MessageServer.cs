// Stand-in for the message server's telnet port: a TCP server on 127.0.0.1 that does the login
// (Callsign : / Password : prompts, the ;PQ: challenge answered by ;PR:) and the server side of the
// B2 exchange, with one mailbox folder per callsign on disk. A message the client sends is written
// to the mailbox of every To:/Cc: addressee as <MID>.b2f (the uncompressed B2 message); the files in
// the client's own mailbox are proposed to it and moved to "delivered" once it has taken them.
// A file "password" in a mailbox makes that account ask for the secure login.
// Given an SSL port (the program uses 8773), the same login and exchange are also served over TLS
// there, with the certificate and key of a PKCS#12 file (no password).
// Usage: MessageServer.exe [port (8772)] [mailbox folder (./mailboxes)] [SSL port] [certificate .pfx (MessageServer.pfx beside the exe)]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

static class MessageServer
{
    static string mailRoot;
    static readonly Encoding Latin1 = Encoding.GetEncoding("iso-8859-1");

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 8772;
        mailRoot = Path.GetFullPath(args.Length > 1 ? args[1] : "mailboxes");
        Directory.CreateDirectory(mailRoot);
        if (args.Length > 2)
        {
            var certificate = new X509Certificate2(args.Length > 3 ? args[3] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MessageServer.pfx"), "");
            var sslListener = new TcpListener(IPAddress.Loopback, int.Parse(args[2]));
            sslListener.Start();
            Console.WriteLine("SSL on 127.0.0.1:" + args[2] + " as " + certificate.Subject);
            new Thread(() => Serve(sslListener, certificate)) { IsBackground = true }.Start();
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("Message server stand-in on 127.0.0.1:" + port + ", mailboxes in " + mailRoot);
        Serve(listener, null);
    }

    static void Serve(TcpListener listener, X509Certificate2 certificate)
    {
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() =>
            {
                try
                {
                    Stream stream = client.GetStream();
                    if (certificate != null)
                    {
                        var ssl = new SslStream(stream);
                        ssl.AuthenticateAsServer(certificate);
                        stream = ssl;
                    }
                    new Session(stream).Run();
                }
                catch (Exception e) { Console.WriteLine("*** " + e.Message); }
                finally { client.Close(); }
            }) { IsBackground = true }.Start();
        }
    }

    static string Mailbox(string call) => Path.Combine(mailRoot, call.Trim().ToUpperInvariant());

    public static string LoginResponse(string challenge, string password)
    {
        byte[] h = MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(challenge + password));
        long v = ((long)(h[3] & 0x3F) << 24) | ((long)h[2] << 16) | ((long)h[1] << 8) | h[0];
        return (v % 100000000).ToString("00000000");
    }

    class Session
    {
        readonly Stream s, raw;   // reads buffered, writes straight through, so a write never meets buffered input
        string user = "";
        public Session(Stream stream) { raw = stream; s = new BufferedStream(stream); }

        void Send(string text) { byte[] b = Latin1.GetBytes(text); raw.Write(b, 0, b.Length); raw.Flush(); Console.Write(text.Replace("\r", "\n")); }

        int Byte() { int b = s.ReadByte(); if (b < 0) throw new EndOfStreamException("link dropped"); return b; }

        string Line()
        {
            var sb = new StringBuilder();
            while (true)
            {
                int b = Byte();
                if (b == 13 || b == 10) { if (sb.Length > 0) break; continue; }
                sb.Append((char)b);
            }
            Console.WriteLine("<< " + sb);
            return sb.ToString().Trim();
        }

        public void Run()
        {
            Send("Callsign :\r");
            string login = Line().ToUpperInvariant();
            if (login.EndsWith("-T") || login.EndsWith("-L")) login = login.Substring(0, login.Length - 2);
            Send("Password :\r");
            Line();
            string challenge = new Random().Next(10000000, 99999999).ToString();
            Send("[SOLRITRASRV-1.0-B2FHM$]\r;PQ: " + challenge + "\rCMS>\r");

            string response = "", line;
            user = login;
            while ((line = Line()).StartsWith(";") || line.StartsWith("["))
            {
                if (line.StartsWith(";FW:")) user = line.Substring(4).Trim().Split(' ')[0].ToUpperInvariant();
                if (line.StartsWith(";PR:")) response = line.Substring(4).Trim();
            }
            string passwordFile = Path.Combine(Mailbox(user), "password");
            if (File.Exists(passwordFile) && response != LoginResponse(challenge, File.ReadAllText(passwordFile).Trim()))
            {
                Send("*** Secure login failed - account password does not match. - Disconnecting\r");
                // Closing with the client's proposals unread would reset the link and could lose the refusal:
                // read on until the client hangs up (5 s at most).
                try { raw.ReadTimeout = 5000; while (s.ReadByte() >= 0) { } } catch (IOException) { }
                return;
            }

            var pending = new List<string>();
            while (true)
            {
                if (line.StartsWith("FQ")) { MarkDelivered(pending); return; }
                if (line.StartsWith("FC"))
                {
                    MarkDelivered(pending);
                    var proposals = new List<string>();
                    while (line.StartsWith("FC")) { proposals.Add(line); line = Line(); }
                    Receive(proposals);
                    if (!Propose(pending)) Send("FF\r");
                }
                else if (line.StartsWith("FF"))
                {
                    MarkDelivered(pending);
                    if (!Propose(pending)) { Send("FQ\r"); return; }
                }
                line = Line();
            }
        }

        // Answer the client's proposals (all accepted) and store each message in its addressees' mailboxes.
        void Receive(List<string> proposals)
        {
            Send("FS " + new string('+', proposals.Count) + "\r");
            foreach (string p in proposals)
            {
                string mid = p.Split(' ')[2];
                byte[] message = Lzhuf.Decode(ReadBlocks());
                var addressees = Latin1.GetString(message).Split(new[] { "\r\n" }, StringSplitOptions.None)
                    .TakeWhile(h => h != "")
                    .Where(h => h.StartsWith("To:", StringComparison.OrdinalIgnoreCase) || h.StartsWith("Cc:", StringComparison.OrdinalIgnoreCase))
                    .Select(h => h.Substring(3).Trim());
                foreach (string to in addressees)
                {
                    Directory.CreateDirectory(Mailbox(to));
                    File.WriteAllBytes(Path.Combine(Mailbox(to), mid + ".b2f"), message);
                    Console.WriteLine("*** " + mid + " stored for " + to);
                }
            }
        }

        byte[] ReadBlocks()
        {
            if (Byte() != 1) throw new InvalidDataException("SOH expected");
            int headerLength = Byte();
            for (int i = 0; i < headerLength; i++) Byte();
            var data = new List<byte>();
            int sum = 0;
            while (true)
            {
                int b = Byte();
                if (b == 4) break;
                if (b != 2) throw new InvalidDataException("STX expected");
                int count = Byte(); if (count == 0) count = 256;
                for (int i = 0; i < count; i++) { int d = Byte(); data.Add((byte)d); sum += d; }
            }
            if (Byte() != (-sum & 0xFF)) throw new InvalidDataException("checksum error");
            return data.ToArray();
        }

        // Offer up to five messages of the user's mailbox; false when there are none.
        bool Propose(List<string> pending)
        {
            var files = Directory.Exists(Mailbox(user)) ? Directory.GetFiles(Mailbox(user), "*.b2f").Take(5).ToList() : new List<string>();
            if (files.Count == 0) return false;
            var blocks = new List<byte[]>();
            var proposals = new StringBuilder();
            foreach (string f in files)
            {
                byte[] message = File.ReadAllBytes(f);
                string mid = Path.GetFileNameWithoutExtension(f);
                string subject = Latin1.GetString(message).Split(new[] { "\r\n" }, StringSplitOptions.None)
                    .TakeWhile(h => h != "").Where(h => h.StartsWith("Subject:", StringComparison.OrdinalIgnoreCase))
                    .Select(h => h.Substring(8).Trim()).FirstOrDefault() ?? "";
                byte[] compressed = Lzhuf.Encode(message);
                blocks.Add(Frame(subject, compressed));
                proposals.Append("FC EM " + mid + " " + message.Length + " " + compressed.Length + " 0\r");
            }
            int sum = Latin1.GetBytes(proposals.ToString()).Sum(b => b);
            Send(proposals + "F> " + (-sum & 0xFF).ToString("X2") + "\r");
            string answer = Line();
            if (!answer.StartsWith("FS")) throw new InvalidDataException("FS expected");
            answer = answer.Substring(2).Trim();
            for (int i = 0; i < files.Count; i++)
            {
                char a = i < answer.Length ? answer[i] : '=';
                if (a == '+' || a == '-') pending.Add(files[i]);
                if (a == '+') { raw.Write(blocks[i], 0, blocks[i].Length); raw.Flush(); Console.WriteLine(">> " + blocks[i].Length + " bytes of " + files[i]); }
            }
            return true;
        }

        static byte[] Frame(string subject, byte[] data)
        {
            var f = new List<byte> { 1, (byte)(subject.Length + 3) };
            f.AddRange(Latin1.GetBytes(subject)); f.Add(0); f.Add((byte)'0'); f.Add(0);
            int sum = 0;
            for (int i = 0; i < data.Length; i += 250)
            {
                int n = Math.Min(250, data.Length - i);
                f.Add(2); f.Add((byte)n);
                for (int j = i; j < i + n; j++) { f.Add(data[j]); sum += data[j]; }
            }
            f.Add(4); f.Add((byte)(-sum & 0xFF));
            return f.ToArray();
        }

        // The client's next command shows it took what it was sent.
        static void MarkDelivered(List<string> pending)
        {
            foreach (string f in pending)
            {
                string done = Path.Combine(Path.GetDirectoryName(f), "delivered");
                Directory.CreateDirectory(done);
                File.Copy(f, Path.Combine(done, Path.GetFileName(f)), true);
                File.Delete(f);
                Console.WriteLine("*** delivered " + f);
            }
            pending.Clear();
        }
    }
}

// LZHUF as B2 uses it: CRC-16 (low byte first) over the rest, the length (4 bytes, low byte first),
// then adaptive Huffman codes over a 2048-byte ring buffer. This encoder writes literals only.
static class Lzhuf
{
    const int N = 2048, F = 60, THRESHOLD = 2, N_CHAR = 256 - THRESHOLD + F, T = N_CHAR * 2 - 1, R = T - 1;
    static int[] freq, prnt, son;

    static void Start()
    {
        freq = new int[T + 1]; prnt = new int[T + N_CHAR]; son = new int[T];
        for (int i = 0; i < N_CHAR; i++) { freq[i] = 1; son[i] = i + T; prnt[i + T] = i; }
        for (int i = 0, j = N_CHAR; j <= R; i += 2, j++) { freq[j] = freq[i] + freq[i + 1]; son[j] = i; prnt[i] = prnt[i + 1] = j; }
        freq[T] = 0xFFFF; prnt[R] = 0;
    }

    static void Rebuild()
    {
        int j = 0;
        for (int i = 0; i < T; i++) if (son[i] >= T) { freq[j] = (freq[i] + 1) / 2; son[j] = son[i]; j++; }
        for (int i = 0, k; j < T; i += 2, j++)
        {
            int f = freq[i] + freq[i + 1];
            for (k = j - 1; f < freq[k]; k--) { }
            k++;
            Array.Copy(freq, k, freq, k + 1, j - k); freq[k] = f;
            Array.Copy(son, k, son, k + 1, j - k); son[k] = i;
        }
        for (int i = 0; i < T; i++) { int k = son[i]; prnt[k] = i; if (k < T) prnt[k + 1] = i; }
    }

    static void Update(int c)
    {
        if (freq[R] == 0x8000) Rebuild();
        c = prnt[c + T];
        do
        {
            int k = ++freq[c], l = c + 1;
            if (k > freq[l])
            {
                while (k > freq[++l]) { }
                l--;
                freq[c] = freq[l]; freq[l] = k;
                int i = son[c]; prnt[i] = l; if (i < T) prnt[i + 1] = l;
                int j = son[l]; son[l] = i; prnt[j] = c; if (j < T) prnt[j + 1] = c;
                son[c] = j; c = l;
            }
        } while ((c = prnt[c]) != 0);
    }

    static ushort Crc(byte[] d, int start)
    {
        int crc = 0;
        for (int i = start; i < d.Length; i++)
        {
            crc ^= d[i] << 8;
            for (int b = 0; b < 8; b++) crc = (crc & 0x8000) != 0 ? ((crc << 1) ^ 0x1021) & 0xFFFF : (crc << 1) & 0xFFFF;
        }
        return (ushort)crc;
    }

    public static byte[] Encode(byte[] data)
    {
        Start();
        var bits = new List<bool>();
        foreach (byte c in data)
        {
            var code = new List<bool>();
            for (int k = prnt[c + T]; k != R; k = prnt[k]) code.Add((k & 1) != 0);
            code.Reverse(); bits.AddRange(code);
            Update(c);
        }
        var o = new List<byte> { 0, 0 };
        o.AddRange(BitConverter.GetBytes(data.Length));
        for (int i = 0; i < bits.Count; i += 8)
        {
            int b = 0;
            for (int j = 0; j < 8; j++) b = (b << 1) | (i + j < bits.Count && bits[i + j] ? 1 : 0);
            o.Add((byte)b);
        }
        byte[] r = o.ToArray();
        ushort crc = Crc(r, 2);
        r[0] = (byte)crc; r[1] = (byte)(crc >> 8);
        return r;
    }

    public static byte[] Decode(byte[] d)
    {
        if (d.Length < 6 || Crc(d, 2) != (d[0] | d[1] << 8)) throw new InvalidDataException("CRC error");
        int size = BitConverter.ToInt32(d, 2), pos = 48, r = N - F;
        Func<int> bit = () => { int p = pos++; return p / 8 < d.Length ? (d[p / 8] >> (7 - p % 8)) & 1 : 0; };
        var text = Enumerable.Repeat((byte)' ', N).ToArray();
        var o = new List<byte>(size);
        Start();
        while (o.Count < size)
        {
            int c = son[R];
            while (c < T) c = son[c + bit()];
            c -= T; Update(c);
            if (c < 256) { o.Add((byte)c); text[r] = (byte)c; r = (r + 1) & (N - 1); continue; }
            // Position: a 3 to 8 bit code for the upper 6 bits, then 6 plain bits.
            int lead = 0, len = 0, code = 0, index = 0;
            int[] counts = { 1, 3, 8, 12, 24, 16 };
            for (len = 1; ; len++)
            {
                lead = (lead << 1) | bit();
                if (len < 3) continue;
                int first = code >> (8 - len);
                if (lead - first < counts[len - 3]) { index += lead - first; break; }
                index += counts[len - 3];
                code += counts[len - 3] << (8 - len);
            }
            int low = 0;
            for (int k = 0; k < 6; k++) low = (low << 1) | bit();
            int from = (r - ((index << 6) | low) - 1) & (N - 1);
            for (int k = 0; k < c - 255 + THRESHOLD && o.Count < size; k++)
            {
                byte b = text[(from + k) & (N - 1)];
                o.Add(b); text[r] = b; r = (r + 1) & (N - 1);
            }
        }
        return o.ToArray();
    }
}

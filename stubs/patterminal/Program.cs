// Stand-in for the pay-at-table (PAT) terminal that calls processor 021's TablePay listener (plain
// TCP, or TLS when the processor runs with usesslforterminals=true; any server certificate is taken).
// One run per command; the PAT framing as 021 reads it: 4 ASCII digits of
// length, then the body with each byte rotated left by 2 bits; the body is "nnnn" + "hhhh" (lengths)
// + header tags (MTYPE SRC DEST ACT) + tags "<TAG>value".
// Start: patterminal.exe <host> <port> <tls|plain> <command>, where command is
//   tables <clerk>                  TTYPE 61: the clerk's tables and checks
//   checks <clerk> <table>          TTYPE 69 for one table
//   check <clerk> <check>           TTYPE 69 for one check
//   pay <clerk> <check> [tip]       TTYPE 69 for the check, the card payment of its amount at the
//                                   terminal, then TTYPE 66 (the payment result) to be posted.
// Each reply is printed as "REPLY TAG=value ..." (TINFO as tables "n:name:count" and checks
// "check/amount/tax"). Payment rule: the approved amount is the check's amount (plus the tip), with a
// generated auth code, reference and RRN; a check amount ending in 51 cents is declined at the
// terminal ("PAY declined", nothing is posted).
using System;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;

namespace PatTerminalStandIn
{
    static class Program
    {
        const char FS = '\x1c';
        static readonly Random Rng = new Random();
        static string _host, _mode;
        static int _port;

        static int Main(string[] a)
        {
            _host = a[0];
            _port = int.Parse(a[1]);
            _mode = a[2];
            string clerk = a.Length > 4 ? a[4] : "0";
            switch (a[3])
            {
                case "tables":
                    Exchange("61", "<TBLNO>0<CHECK>0<CLERK>" + clerk);
                    return 0;
                case "checks":
                    Exchange("69", "<TBLNO>" + a[5] + "<CHECK>0<CLERK>" + clerk);
                    return 0;
                case "check":
                    Exchange("69", "<TBLNO>0<CHECK>" + a[5] + "<CLERK>" + clerk);
                    return 0;
                case "pay":
                    string reply = Exchange("69", "<TBLNO>0<CHECK>" + a[5] + "<CLERK>" + clerk);
                    string tinfo = Tag(reply, "TINFO");
                    string[] t = tinfo.Split(FS);
                    if (Tag(reply, "RESP") != "000" || t.Length < 6) { Console.WriteLine("PAY nothing to pay"); return 1; }
                    int amount = int.Parse(t[4]) + int.Parse(t[5]), tip = a.Length > 6 ? int.Parse(a[6]) : 0;
                    if (amount % 100 == 51) { Console.WriteLine("PAY declined"); return 1; }
                    string auth = Rng.Next(100000, 999999).ToString(), reference = DateTime.Now.ToString("HHmmss") + Rng.Next(1000, 9999);
                    string pinfo = "************4242" + FS + FS + "2812" + FS + auth + FS + "2" + FS + amount + FS + FS + FS + tip;
                    Exchange("66", "<TBLNO>" + t[0] + "<CHECK>" + a[5] + "<CLERK>" + clerk + "<PTYPE>1<PNUM>" + reference + "<RRN>" + reference + "0<TRESP>000<HNAME>VISA<ACODE>" + auth
                        + "<BAISO>00<BARES>APPROVED<BAT>001<CUSNA>STAND IN<DATE>" + DateTime.Now.ToString("yyMMdd") + "<TIME>" + DateTime.Now.ToString("HHmmss") + "<PINFO>" + pinfo);
                    Console.WriteLine("PAY approved " + amount + " tip " + tip + " auth " + auth);
                    return 0;
            }
            return 2;
        }

        static string Exchange(string ttype, string tags)
        {
            string header = "<MTYPE>TAG<SRC>TERMINAL<DEST>TGI<ACT>NO";
            string tmp = header.Length.ToString("0000") + header + "<TTYPE>" + ttype + tags + "<TSN>PAT0001<MID>M123<TID>T456<SEQ>" + Rng.Next(1000, 9999) + "<POS>1";
            byte[] body = Encoding.ASCII.GetBytes(tmp.Length.ToString("0000") + tmp);
            for (int i = 0; i < body.Length; i++) body[i] = (byte)((body[i] >> 6 & 0x03) | ((body[i] << 2) & 0xFC));
            byte[] frame = Encoding.ASCII.GetBytes(body.Length.ToString("0000")).Concat(body).ToArray();
            using (var client = new TcpClient(_host, _port))
            {
                Stream stream = client.GetStream();
                if (_mode == "tls")
                {
                    var ssl = new SslStream(stream, false, (s, c, ch, e) => c != null);
                    ssl.AuthenticateAsClient("ingenicopat", null, SslProtocols.Tls12, false);
                    stream = ssl;
                }
                stream.ReadTimeout = 30000;
                stream.Write(frame, 0, frame.Length);
                stream.Flush();
                byte[] length = ReadExactly(stream, 4);
                byte[] reply = ReadExactly(stream, int.Parse(Encoding.ASCII.GetString(length)));
                for (int i = 0; i < reply.Length; i++) reply[i] = (byte)(((reply[i] & 0x03) << 6) | ((reply[i] & 0xFC) >> 2));
                string text = Encoding.ASCII.GetString(reply);
                Console.WriteLine("REPLY " + string.Join(" ", text.Split('<').Skip(1).Select(p => p.Replace('>', '=').Replace(FS, '|'))));
                return text;
            }
        }

        static string Tag(string text, string tag)
        {
            string part = text.Split('<').FirstOrDefault(p => p.StartsWith(tag + ">"));
            return part == null ? string.Empty : part.Substring(tag.Length + 1);
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) throw new IOException("closed after " + read + " of " + count);
            return buffer;
        }
    }
}

// Stand-in for the SPSI payment terminal that processor 008 (Quanedor) drives over raw TCP, and for
// the same terminal acting table-side against 008's TablePay listener.
// Start: spsiterminal.exe <port>. Frame both ways: 2-byte big-endian length + ASCII payload of
// FS + 2-char field id + value. A request starts 15 (request number), 09 (protocol), 13 (service id);
// the reply echoes them and carries 11 (status). Services: 01 sale, 03 sale with tip (the terminal
// adds a 10% tip), 04 telephone/mail order, 05 refund, 06 void (75 = reference of a journal entry),
// their offline forms 10/11/12/13/14 (03 = offline auth required, 11 takes 02 = tip), 30 batch totals,
// 31 batch close (empties the journal, next batch number), 99 status (37 POS number, 81 version).
// Transactions answer in two parts: 11=P01 with the customer receipt (39), then, after the
// processor's header-only continuation, the result; batch totals/close send the report (65) as
// 11=P02 + final part. Receipts are RS GS separated records with a 6-char record header.
// Decline rule: an amount ending in 51 cents gets 11=051. A void of a reference that is not in the
// journal gets 11=L41; a missing mandatory field gets 11=M<id> (01 amount, 03 offline auth). An
// unknown service id gets 11=L20. Otherwise approved for the requested amount, with a generated
// auth code and reference.
// Table-side: a line on stdin "check <host> <port> <check> <server>", "close <host> <port>" or
// "pos <host> <port> <73 value>" connects to the TablePay listener and sends 74/09/73 (01 check,
// 03 batch close); terminal requests that arrive on that socket meanwhile are answered as above; the
// final 74/09/73/11 reply is printed as "TABLEPAY id=value ...". Each exchange is printed too.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SpsiTerminalStandIn
{
    static class Program
    {
        const char FS = '\x1c', RS = '\x1e', GS = '\x1d';
        static readonly object Gate = new object();
        static readonly Dictionary<string, int> Journal = new Dictionary<string, int>(); // reference -> signed amount
        static int _batch = 1, _sequence, _auth = 100000 + Environment.TickCount % 800000;
        static readonly Random Rng = new Random();

        static void Main(string[] args)
        {
            var listener = new TcpListener(IPAddress.Loopback, args.Length > 0 ? int.Parse(args[0]) : 27600);
            listener.Start();
            Console.WriteLine("spsiterminal listening on " + listener.LocalEndpoint);
            new Thread(ReadCommands) { IsBackground = true }.Start();
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    Dictionary<string, string> request;
                    while ((request = Read(stream)) != null)
                        Answer(stream, request);
                }
                catch (IOException) { }
                catch (SocketException) { }
            }
        }

        /// <summary>Answers one terminal request (in one or two parts).</summary>
        static void Answer(NetworkStream stream, Dictionary<string, string> q)
        {
            string service = Get(q, "13");
            var header = new List<KeyValuePair<string, string>> { F("15", Get(q, "15")), F("09", "02"), F("13", service) };
            var body = new List<KeyValuePair<string, string>>();
            string status = "000", report = null, customerReceipt = null;
            lock (Gate)
            {
                switch (service)
                {
                    case "01": case "03": case "04": case "05": case "06":
                    case "10": case "11": case "12": case "13": case "14":
                        status = Transaction(service, q, body, out customerReceipt);
                        break;
                    case "30": case "31":
                        report = Totals(service == "31", body);
                        break;
                    case "99":
                        body.Add(F("37", "POS" + Get(q, "15")));
                        body.Add(F("81", "SPSI-STANDIN 1.0"));
                        break;
                    default:
                        status = "L20";
                        break;
                }
            }
            if (customerReceipt != null || report != null)
            {
                var part = new List<KeyValuePair<string, string>>(header);
                part.Add(customerReceipt != null ? F("39", customerReceipt) : F("65", report.Substring(0, report.Length / 2)));
                part.Add(F("11", customerReceipt != null ? "P01" : "P02"));
                Write(stream, part);
                Console.WriteLine("part sent, waiting for continuation");
                Dictionary<string, string> continuation = Read(stream);
                if (continuation == null || continuation.Count != 3) return;
                if (report != null) body.Add(F("65", report.Substring(report.Length / 2)));
            }
            var reply = new List<KeyValuePair<string, string>>(header);
            reply.AddRange(body);
            reply.Add(F("11", status));
            Write(stream, reply);
        }

        static string Transaction(string service, Dictionary<string, string> q, List<KeyValuePair<string, string>> body, out string customerReceipt)
        {
            customerReceipt = null;
            bool offline = string.CompareOrdinal(service, "10") >= 0;
            bool refund = service == "05" || service == "13", isVoid = service == "06" || service == "14";
            int amount;
            if (!int.TryParse(Get(q, "01"), out amount)) return "M01";
            if (offline && string.IsNullOrEmpty(Get(q, "03"))) return "M03";
            if (amount % 100 == 51) return "051";
            int tip = 0;
            if (service == "03") tip = amount / 10;
            if (service == "11") int.TryParse(Get(q, "02"), out tip);
            string reference;
            if (isVoid)
            {
                reference = Get(q, "75");
                if (!Journal.ContainsKey(reference)) return "L41";
                amount = Math.Abs(Journal[reference]);
                Journal.Remove(reference);
            }
            else
            {
                reference = DateTime.Now.ToString("yyMMdd") + (++_sequence).ToString("000000");
                Journal[reference] = refund ? -(amount + tip) : amount + tip;
            }
            string auth = offline ? Get(q, "03") : (++_auth % 1000000).ToString("000000");
            DateTime now = DateTime.Now;
            bool manual = Get(q, "68") == "1";
            string kind = refund ? "REFUND" : isVoid ? "VOID" : "PURCHASE";
            string[] lines = { kind, "VISA ************1111", "AMOUNT " + Money(amount), "TIP " + Money(tip), "TOTAL " + Money(amount + tip), "AUTH " + auth, "REF " + reference, "APPROVED" };
            customerReceipt = Receipt(new[] { "CUSTOMER COPY" }.Concat(lines));
            body.Add(F("01", amount.ToString()));
            if (tip > 0 || service == "03" || service == "11") body.Add(F("02", tip.ToString()));
            body.Add(F("03", auth));
            body.Add(F("06", "************1111"));
            body.Add(F("07", "V"));
            body.Add(F("12", _sequence.ToString("000000")));
            body.Add(F("25", "CHEQUING"));
            body.Add(F("26", "A0000000031010"));
            body.Add(F("27", "VISA CREDIT"));
            body.Add(F("29", "STAND IN/CARDHOLDER"));
            body.Add(F("31", "APPROVED"));
            body.Add(F("38", "SPSI0001"));
            body.Add(F("41", now.ToString("yyyy/MM/dd")));
            body.Add(F("42", now.ToString("HH:mm:ss")));
            body.Add(F("43", _batch.ToString("000")));
            body.Add(F("46", "0"));
            body.Add(F("60", "VISA"));
            body.Add(F("61", "1"));
            body.Add(F("64", Receipt(new[] { "MERCHANT COPY" }.Concat(lines))));
            body.Add(F("66", manual ? "3" : "2"));
            body.Add(F("69", "E800"));
            if (Get(q, "72").Length > 0) body.Add(F("72", Get(q, "72")));
            body.Add(F("75", reference));
            body.Add(F("82", now.ToString("yyyy-MM-dd HH:mm:ss")));
            return "000";
        }

        static string Totals(bool close, List<KeyValuePair<string, string>> body)
        {
            int count = Journal.Count, total = Journal.Values.Sum();
            string report = Receipt(new[] { close ? "BATCH CLOSE" : "BATCH TOTALS", "BATCH " + _batch.ToString("000"), "COUNT " + count, "NET TOTAL " + Money(total), close ? "BATCH CLOSED" : "BATCH OPEN" });
            body.Add(F("43", _batch.ToString("000")));
            body.Add(F("14", total.ToString()));
            if (close)
            {
                Journal.Clear();
                _batch++;
            }
            return report;
        }

        static string Money(int cents)
        {
            return (cents / 100m).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);
        }

        static string Receipt(IEnumerable<string> lines)
        {
            int n = 0;
            return string.Join(RS.ToString() + GS, lines.Select(l => "R" + (++n).ToString("00000") + l));
        }

        /// <summary>Table-side commands from stdin.</summary>
        static void ReadCommands()
        {
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] w = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length < 3) continue;
                var request = new List<KeyValuePair<string, string>> { F("74", (Rng.Next(90) + 10).ToString()), F("09", "02") };
                if (w[0] == "check" && w.Length >= 5) { request.Add(F("73", "01")); request.Add(F("72", w[3])); request.Add(F("30", w[4])); }
                else if (w[0] == "close") request.Add(F("73", "03"));
                else if (w[0] == "pos" && w.Length >= 4) request.Add(F("73", w[3]));
                else continue;
                string host = w[1];
                int port = int.Parse(w[2]);
                new Thread(() => TablePay(host, port, request)) { IsBackground = true }.Start();
            }
        }

        static void TablePay(string host, int port, List<KeyValuePair<string, string>> request)
        {
            try
            {
                using (var client = new TcpClient(host, port))
                {
                    NetworkStream stream = client.GetStream();
                    Write(stream, request);
                    Dictionary<string, string> message;
                    while ((message = Read(stream)) != null)
                    {
                        if (message.ContainsKey("74"))
                        {
                            Console.WriteLine("TABLEPAY " + string.Join(" ", message.Select(p => p.Key + "=" + p.Value)));
                            return;
                        }
                        Answer(stream, message);
                    }
                    Console.WriteLine("TABLEPAY closed");
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("TABLEPAY error " + ex.Message);
            }
        }

        static KeyValuePair<string, string> F(string id, string value)
        {
            return new KeyValuePair<string, string>(id, value);
        }

        static string Get(Dictionary<string, string> q, string id)
        {
            string v;
            return q.TryGetValue(id, out v) ? v : string.Empty;
        }

        static Dictionary<string, string> Read(NetworkStream stream)
        {
            byte[] head = ReadExactly(stream, 2);
            if (head == null) return null;
            byte[] data = ReadExactly(stream, head[0] << 8 | head[1]);
            if (data == null) return null;
            string text = Encoding.ASCII.GetString(data);
            Console.WriteLine("<< " + Visible(text));
            var fields = new Dictionary<string, string>();
            foreach (string f in text.Split(new[] { FS }, StringSplitOptions.RemoveEmptyEntries))
                if (f.Length >= 2 && !fields.ContainsKey(f.Substring(0, 2)))
                    fields[f.Substring(0, 2)] = f.Substring(2);
            return fields;
        }

        static void Write(NetworkStream stream, List<KeyValuePair<string, string>> fields)
        {
            string text = string.Concat(fields.Select(p => FS + p.Key + p.Value));
            // The processor decodes replies as UTF-7, where a '+' length byte would start a shifted
            // sequence: pad the text so that the low length byte is never '+'.
            if ((text.Length & 0xff) == '+') text += FS + "99";
            byte[] payload = Encoding.ASCII.GetBytes(text);
            byte[] frame = new byte[payload.Length + 2];
            frame[0] = (byte)(payload.Length >> 8);
            frame[1] = (byte)payload.Length;
            payload.CopyTo(frame, 2);
            stream.Write(frame, 0, frame.Length);
            Console.WriteLine(">> " + Visible(text));
        }

        static byte[] ReadExactly(NetworkStream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) return null;
            return buffer;
        }

        static string Visible(string text)
        {
            return text.Replace(FS, '|').Replace(RS, '~').Replace(GS, '^');
        }
    }
}

// Stand-in for the FS-tagged ECR payment terminal reached over raw TCP (no STX/ETX/LRC on TCP), as
// processors 011 ElavonV1, 016 GLBTABV1 and 020 GlobalV2 (model ECR, port P), 023 IngenicoTETRA
// (model TETRA, port P+1) and 026 FendazoV1 (model FENDAZO, port P+2) read it.
// Start: ecrterminal.exe [P=27450] [inputTimeoutMs=30000] [dateForm=yyMMdd]. Port P+3 is the ECR
// model's serial line (STX data ETX LRC frames, each answered ACK/NAK), reached as PAYL_SERIAL_DEVICE
// "tcp://127.0.0.1:{0}". Tag 102 is today's date in dateForm: yyMMdd as 016, 020, 023 and 026 read it,
// MMddyy as 011's terminal sends it.
// Protocol: a request is "<2-digit command>" + FS + "<3-digit tag><value>"...; each reply frame is
// "<2-digit status><flag>" + FS-separated tagged fields, written in one send, frames >= 350 ms apart.
// DC1 (0x11) keep-alives are sent while the terminal works. "99x" frames are progress: "991" (no
// data) may be acked, "990" carries the card read and waits for the POS ack "990". Flag '1' frames
// are parts of a multi-part reply (batch totals per card type) ending with a flag '0' frame that
// holds tag 100. TETRA sends its EMV/receipt data as a GS record (acked "990") before the result,
// its batch totals as RS-separated records, and answers "91" with "910" + the last result, or a bare
// "91" when the last transaction never reached a result. A request ending in ACK (0x06) on FENDAZO
// aborts the transaction in progress. An unknown command (e.g. the ping "000010") gets the
// "invalid ECR parameter" status: 30 (FENDAZO 32). Only one transaction runs at a time: status 95.
// Statuses: 00 approved, 01 partial, 10 declined, 12 cancelled (FENDAZO 13), 13 input timeout
// (FENDAZO 14), 14 no such transaction (FENDAZO 31), 15 batch empty, 95 busy.
// Decline rule (cents of the amount): 51 host decline; 52 customer cancels; 53 no card presented
// (the terminal waits inputTimeoutMs, sending DC1, then times out); 54 partial approval of half the
// amount; 91 link reset after host approval (the result is kept for "91"); 92 link reset before
// processing. Any other amount is approved for the requested amount with a generated auth code,
// invoice and reference; approved sales, forces and commits join the batch that "20"/"21" close.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace EcrTerminalStandIn
{
    enum Model { ECR, TETRA, FENDAZO }

    class Txn
    {
        public string Cmd, Card, Pan, Auth, Invoice;
        public int Amount;
        public bool Voided;
    }

    class Terminal
    {
        public Model Model;
        public readonly object Sync = new object();
        public Session Busy;
        public readonly List<Txn> Batch = new List<Txn>();
        public readonly List<Txn> Preauths = new List<Txn>();
        public int BatchNo = 1, Seq;
        public string LastResult;
        public readonly Random Rnd = new Random();
    }

    static class Program
    {
        public const char FS = (char)0x1C, GS = (char)0x1D, RS = (char)0x1E, DC1 = (char)0x11, ACK = (char)0x06;
        public static int InputTimeoutMs = 30000;
        public static string DateForm = "yyMMdd";

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 27450;
            if (args.Length > 1) InputTimeoutMs = int.Parse(args[1]);
            if (args.Length > 2) DateForm = args[2];
            var terminals = Enum.GetValues(typeof(Model)).Cast<Model>().Select(m => new Terminal { Model = m }).ToList();
            for (int i = 0; i < 4; i++)
            {
                var terminal = terminals[i % 3];
                bool serial = i == 3;
                var listener = new TcpListener(IPAddress.Loopback, port + i);
                listener.Start();
                Console.WriteLine("ECR terminal stand-in: model " + terminal.Model + (serial ? " serial line" : "") + " on 127.0.0.1:" + (port + i));
                new Thread(() =>
                {
                    while (true)
                    {
                        var s = listener.AcceptSocket();
                        new Thread(new Session(s, terminal, serial).Run) { IsBackground = true }.Start();
                    }
                }) { IsBackground = true }.Start();
            }
            Thread.Sleep(Timeout.Infinite);
        }

        public static string Show(string s)
        {
            return s.Replace(FS.ToString(), "<FS>").Replace(GS.ToString(), "<GS>").Replace(RS.ToString(), "<RS>")
                    .Replace(DC1.ToString(), "<DC1>").Replace(ACK.ToString(), "<ACK>");
        }
    }

    class Session
    {
        readonly Socket s;
        readonly Terminal t;
        readonly BlockingCollection<string> inbox = new BlockingCollection<string>();
        readonly BlockingCollection<char> lineAcks = new BlockingCollection<char>();
        readonly bool serial;
        DateTime lastSend = DateTime.MinValue;
        volatile bool closed;
        public volatile bool Aborted;
        const char FS = Program.FS;

        public Session(Socket socket, Terminal terminal, bool serialLine) { s = socket; t = terminal; serial = serialLine; }

        static char Lrc(string text) { int lrc = 0; foreach (char c in text) lrc ^= c & 0xFF; return (char)lrc; }

        // Serial line: STX data ETX LRC frames; a good frame is answered ACK, a bad one NAK.
        void SerialReader()
        {
            var buf = new byte[4096];
            var frame = new StringBuilder();
            int state = 0; // 0 idle, 1 in frame, 2 LRC next
            try
            {
                int n;
                while ((n = s.Receive(buf)) > 0)
                    foreach (char c in Encoding.GetEncoding(28591).GetString(buf, 0, n))
                    {
                        if (state == 0 && (c == '\x06' || c == '\x15')) lineAcks.Add(c);
                        else if (state == 0 && c == '\x02') { state = 1; frame.Clear(); }
                        else if (state == 1 && c == '\x03') state = 2;
                        else if (state == 1) frame.Append(c);
                        else if (state == 2)
                        {
                            state = 0;
                            bool ok = c == Lrc(frame + "\x03");
                            SendRaw(ok ? "\x06" : "\x15");
                            if (ok) inbox.Add(frame.ToString());
                        }
                    }
            }
            catch (Exception) { }
            closed = true;
            inbox.Add(null);
        }

        // Collects what arrives until the line is idle for 60 ms: that is one message.
        void Reader()
        {
            var buf = new byte[4096];
            var sb = new StringBuilder();
            try
            {
                while (true)
                {
                    int n = s.Receive(buf);
                    if (n <= 0) break;
                    sb.Append(Encoding.ASCII.GetString(buf, 0, n));
                    Thread.Sleep(60);
                    if (s.Available > 0) continue;
                    inbox.Add(sb.ToString());
                    sb.Clear();
                }
            }
            catch (Exception) { }
            closed = true;
            inbox.Add(null);
        }

        public void Run()
        {
            new Thread(serial ? (ThreadStart)SerialReader : Reader) { IsBackground = true }.Start();
            try
            {
                string msg;
                while ((msg = inbox.Take()) != null)
                {
                    Log("<- ", msg);
                    bool abort = msg.EndsWith(Program.ACK.ToString());
                    msg = msg.Trim('\x02', '\x03', '\x06', '\x11');
                    if (msg.IndexOf('\x03') > 0) msg = msg.Substring(0, msg.IndexOf('\x03'));
                    if (msg == "990") continue; // a late acknowledgement
                    Handle(msg, abort);
                    if (closed) break;
                }
            }
            catch (Exception ex) { Console.WriteLine(t.Model + " session error: " + ex.Message); }
            try { s.Close(); } catch { }
        }

        void Log(string dir, string text) { Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + t.Model + " " + dir + Program.Show(text)); }

        void SendRaw(string data)
        {
            if (closed) return;
            try { s.Send(Encoding.GetEncoding(28591).GetBytes(data)); } catch { closed = true; }
        }

        void SendFrame(string frame)
        {
            int wait = 350 - (int)(DateTime.Now - lastSend).TotalMilliseconds;
            if (wait > 0) Thread.Sleep(wait);
            Log("-> ", frame);
            if (!serial) SendRaw(frame);
            for (int i = 0; serial && i < 3; i++)
            {
                char ack;
                SendRaw("\x02" + frame + "\x03" + Lrc(frame + "\x03"));
                if (!lineAcks.TryTake(out ack, 2000) || ack == '\x06') break;
            }
            lastSend = DateTime.Now;
        }

        // Waits for the POS acknowledgement "990"; false when none came in time or the POS went away.
        bool WaitAck(int ms)
        {
            var end = DateTime.Now.AddMilliseconds(ms);
            while (!closed && !Aborted)
            {
                int left = (int)(end - DateTime.Now).TotalMilliseconds;
                string m;
                if (left <= 0 || !inbox.TryTake(out m, Math.Min(left, 100))) { if (left <= 0) return false; continue; }
                if (m == null) { closed = true; return false; }
                Log("<- ", m);
                if (m.Trim('\x02', '\x03', '\x11') == "990") return true;
            }
            return false;
        }

        void Reset()
        {
            Log("-- ", "link reset");
            try { s.LingerState = new LingerOption(true, 0); s.Close(); } catch { }
            closed = true;
        }

        static string F(params string[] parts) { return string.Join(FS.ToString(), parts.Where(p => p != null)); }

        string Code(string ecr, string fendazo) { return t.Model == Model.FENDAZO ? fendazo : ecr; }

        string Status(string code, string cmd, string text) { return F(code + "0", "100" + cmd, "402" + text); }

        void Handle(string msg, bool abort)
        {
            string[] fields = msg.Split(FS);
            string cmd = fields[0];
            var tags = new Dictionary<string, string>();
            foreach (var f in fields.Skip(1).Where(f => f.Length >= 3)) tags[f.Substring(0, 3)] = f.Substring(3);

            if (abort && t.Model == Model.FENDAZO)
                lock (t.Sync) { if (t.Busy != null && t.Busy != this) t.Busy.Aborted = true; }

            if (cmd == "91" && t.Model == Model.TETRA)
            {
                string last;
                lock (t.Sync) last = t.LastResult;
                SendFrame(last == null ? "91" : "910" + last);
                return;
            }
            if (!new[] { "00", "01", "02", "03", "04", "05", "06", "20", "21" }.Contains(cmd)
                || (cmd == "06" && t.Model != Model.FENDAZO))
            {
                SendFrame(Code("300", "320"));
                return;
            }
            lock (t.Sync)
            {
                if (t.Busy != null) { SendFrame(Status("95", cmd, "TERMINAL BUSY")); return; }
                t.Busy = this;
                t.LastResult = null;
            }
            try
            {
                Thread.Sleep(50);
                SendRaw(Program.DC1.ToString());
                Thread.Sleep(500);
                string final;
                switch (cmd)
                {
                    case "20": case "21": BatchClose(cmd); return;
                    case "02": final = Commit(cmd, tags); break;
                    case "05": case "06": final = Void(cmd, tags); break;
                    default:
                        final = CardTransaction(cmd, tags);
                        if (final == null) return;
                        break;
                }
                lock (t.Sync) t.LastResult = final;
                SendFrame(final);
            }
            finally
            {
                lock (t.Sync) t.Busy = null;
            }
        }

        // Sale 00, preauth 01, refund 03, force 04: the card is read, then the host answers.
        string CardTransaction(string cmd, Dictionary<string, string> tags)
        {
            int amount;
            if (!tags.ContainsKey("001") || !int.TryParse(tags["001"], out amount)) return Code("300", "320");
            int cents = amount % 100;
            if (cents == 92) { Reset(); return null; }

            SendFrame(F("991", "800PRESENT CARD"));
            WaitAck(600);
            if (cents == 53)
            {
                var end = DateTime.Now.AddMilliseconds(Program.InputTimeoutMs);
                while (DateTime.Now < end && !Aborted && !closed) { Thread.Sleep(500); SendRaw(Program.DC1.ToString()); }
                if (closed) return null;
                return Aborted ? Status(Code("12", "13"), cmd, "CANCELLED") : Status(Code("13", "14"), cmd, "TIMEOUT");
            }
            if (cents == 52 || Aborted) return Status(Code("12", "13"), cmd, "CANCELLED");

            string type;
            tags.TryGetValue("002", out type);
            var txn = new Txn { Cmd = cmd, Amount = cents == 54 ? amount / 2 : amount };
            txn.Card = type == "1" ? "DEBIT" : type == "4" ? "EBT" : "VISA";
            txn.Pan = type == "1" ? "************0019" : type == "4" ? "************6001" : "************1111";
            lock (t.Sync)
            {
                t.Seq++;
                txn.Auth = t.Rnd.Next(100000, 999999).ToString();
                txn.Invoice = tags.ContainsKey("004") && tags["004"].Length > 0 ? tags["004"] : t.Seq.ToString("D6");
            }

            if (t.Model == Model.TETRA)
                SendFrame(F("000", "901010401" + Program.GS + "930AID" + Program.GS + "931A0000000031010"
                    + Program.GS + "932ReceiptNumber" + Program.GS + "933" + txn.Invoice));
            else if (t.Model == Model.FENDAZO)
                SendFrame(F("990", "300" + (txn.Card == "DEBIT" ? "2" : "1"), "301" + txn.Card, "302" + txn.Pan));
            else
                SendFrame(F("990", "300" + CardCode(txn.Card), "302" + txn.Pan));
            if (!WaitAck(Program.InputTimeoutMs + 3000))
                return Aborted ? Status(Code("12", "13"), cmd, "CANCELLED") : null;

            if (cents == 51)
            {
                return t.Model == Model.FENDAZO
                    ? F("100", "100" + cmd, Date(), Time(), "302" + txn.Pan, "40105", "402DECLINED")
                    : F("100", "100" + cmd, Date(), Time(), "1090", "300" + CardCode(txn.Card), "302" + txn.Pan, "40105", "402DECLINED", "40305");
            }
            lock (t.Sync)
            {
                if (cmd == "01") t.Preauths.Add(txn);
                else t.Batch.Add(txn);
            }
            string final = Approval(cents == 54 ? "01" : "00", cmd, txn, "APPROVED");
            if (cents == 91) { lock (t.Sync) t.LastResult = final; Reset(); return null; }
            return final;
        }

        string Commit(string cmd, Dictionary<string, string> tags)
        {
            Txn pre;
            lock (t.Sync)
            {
                string inv;
                tags.TryGetValue("004", out inv);
                pre = t.Preauths.LastOrDefault(p => string.IsNullOrEmpty(inv) || p.Invoice == inv);
                if (pre != null) { t.Preauths.Remove(pre); pre.Cmd = cmd; t.Batch.Add(pre); }
            }
            return pre == null ? Status(Code("14", "31"), cmd, "NO OPEN PREAUTH") : Approval("00", cmd, pre, "COMPLETED");
        }

        // 05 voids a sale (FENDAZO 06 a refund). Matched by auth code (005), invoice (004),
        // amount (001/127) and original type (134) when given, else the last transaction.
        string Void(string cmd, Dictionary<string, string> tags)
        {
            string auth, inv, amt, orig;
            tags.TryGetValue("005", out auth);
            tags.TryGetValue("004", out inv);
            if (!tags.TryGetValue("001", out amt)) tags.TryGetValue("127", out amt);
            tags.TryGetValue("134", out orig);
            if (t.Model == Model.FENDAZO) orig = cmd == "06" ? "10" : "00";
            Txn txn;
            lock (t.Sync)
            {
                txn = t.Batch.LastOrDefault(x => !x.Voided
                    && (string.IsNullOrEmpty(auth) || x.Auth == auth)
                    && (string.IsNullOrEmpty(inv) || x.Invoice == inv)
                    && (string.IsNullOrEmpty(amt) || x.Amount.ToString() == amt)
                    && (string.IsNullOrEmpty(orig) || (orig == "10") == (x.Cmd == "03")));
                if (txn != null) txn.Voided = true;
            }
            return txn == null ? Status(Code("14", "31"), cmd, "NO SUCH TRANSACTION") : Approval("00", cmd, txn, "VOIDED");
        }

        void BatchClose(string cmd)
        {
            List<Txn> done;
            int batchNo;
            lock (t.Sync)
            {
                done = t.Batch.Where(x => !x.Voided).ToList();
                batchNo = t.BatchNo;
                if (done.Count > 0 || t.Model == Model.FENDAZO) { t.Batch.Clear(); t.BatchNo++; }
            }
            if (done.Count == 0 && t.Model != Model.FENDAZO)
            {
                lock (t.Sync) t.LastResult = null;
                SendFrame(F("150", "100" + cmd, "500" + batchNo.ToString("D3"), "402BATCH EMPTY"));
                return;
            }
            // Refunds count negative in the net totals.
            var groups = done.GroupBy(x => x.Card).Select(g => new { Card = g.Key, Count = g.Count(), Net = g.Sum(x => x.Cmd == "03" ? -x.Amount : x.Amount) }).ToList();
            int total = groups.Sum(g => g.Net);
            string header = F("000", t.Model == Model.TETRA ? null : "100" + cmd, Date(), Time(), "109" + total,
                "500" + batchNo.ToString("D3"), "601T0000001", "602M000000001");
            if (t.Model == Model.TETRA)
            {
                var records = groups.Select((g, i) => F("00" + (i + 1), "300" + CardCode(g.Card), "109" + g.Net, "113" + g.Count)).ToList();
                records.Add(header);
                SendFrame(string.Join(Program.RS.ToString(), records));
                return;
            }
            foreach (var g in groups)
            {
                SendFrame(t.Model == Model.FENDAZO
                    ? F("001", "300" + (g.Card == "DEBIT" ? "2" : "1"), "301" + g.Card, "109" + g.Net)
                    : F("001", "300" + CardCode(g.Card), "109" + g.Net, "113" + g.Count));
                WaitAck(600);
            }
            SendFrame(header);
        }

        string Approval(string status, string cmd, Txn x, string text)
        {
            if (t.Model == Model.FENDAZO)
                return F(status + "0", "100" + cmd, Date(), Time(), "109" + x.Amount, "110" + x.Invoice,
                    "300" + (x.Card == "DEBIT" ? "2" : "1"), "301" + x.Card, "302" + x.Pan, "3030", "305C", "306A0000000031010",
                    "3080000008000", "310E800", "312" + x.Card, "400" + x.Auth, "40100", "402" + text, "420" + x.Amount,
                    "602ECR STAND-IN", "708THANK YOU");
            return F(status + "0", t.Model == Model.TETRA ? null : "100" + cmd, "101" + status, Date(), Time(), "109" + x.Amount,
                "110" + x.Invoice, "112R" + x.Invoice, "113" + x.Invoice, "300" + CardCode(x.Card), "301" + x.Card, "302" + x.Pan,
                "3030", "3062", "308A0000000031010", "3090000008000", "310E800", "311" + x.Card, "3121", "400" + x.Auth,
                "40100", "402" + text, "40300", x.Card == "DEBIT" ? "404" + x.Invoice : null, "406" + x.Invoice,
                "500" + t.BatchNo.ToString("D3"), "601T0000001", "602M000000001", "700ECR STAND-IN", "707THANK YOU");
        }

        static string CardCode(string card) { return card == "DEBIT" ? "00" : card == "EBT" ? "11" : "01"; }
        static string Date() { return "102" + DateTime.Now.ToString(Program.DateForm); }
        static string Time() { return "103" + DateTime.Now.ToString("HHmmss"); }
    }
}

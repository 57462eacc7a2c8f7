// Stand-in for the serial SoftPay pin pad (processor 009 MirenoCrDb) and SoftPay terminal
// (processor 019 GlobalV1); both speak the same protocol. It is not the device's software: it
// answers the frames as the processors' code reads them, on a serial device of this machine (one
// end of a pty pair made by socat). Mono's SerialPort cannot open a pty (no modem lines), so the
// processors reach the other end as a serial line served over TCP (ser2net-like, again socat).
//
// Start: socat pty,raw,echo=0,link=/tmp/softpay-com1 pty,raw,echo=0,link=/tmp/softpay-dev &
//        mono out/stubs/softpayterminal/softpayterminal.exe /tmp/softpay-dev [--lrc-stx] &
//        socat -t 0 tcp-listen:47901,bind=127.0.0.1,reuseaddr,fork,max-children=1 file:/tmp/softpay-com1,raw,echo=0 &
//        processors: PAYL_SERIAL_DEVICE=tcp://127.0.0.1:4790{0}, request SerialPort 1 (COM1)
//
// Protocol: frames STX data ETX LRC, LRC = XOR of data and ETX. A frame with the right LRC is
// answered ACK, else NAK. Its own reply frames wait for ACK; on NAK the same frame goes again, three
// sends in all. With --lrc-stx (terminal firmware whose LRC also covers STX) every reply carries
// that LRC. Data are tag^value pairs (a trailing CR LF is ignored); 10001 = transaction type,
// 10002 = account type, 10007 = amount in cents, 10022 = card code (65613 = debit).
//   type 0      reset: no reply, a pending reply is dropped
//   type 66     status: 11010^103 (SoftPay connected)
//   type 1, 260 sale; 262 refund; 45 void: the customer presents a card and the reply carries
//               11001 masked PAN, 11002 expiry, 11003 amount (= requested), 11004 auth code
//               (generated), 11006 card type (1 debit when 10022 is 65613, else 0 credit),
//               11007 date MMddyy, 11008 time HHmmss, 11009 invoice (sequence), 11031 BIN,
//               11051 entry mode (3 chip for debit, 2 swipe for credit)
//   other type, odd field count, missing or non-numeric amount: 11010^102 (format error)
// Rules of this stand-in: an amount above 999999 cents is refused as a test amount (11010^106);
// an amount ending in 51 cents is declined (11005^05, no auth code); an amount ending in 98 cents
// makes the customer take 3 s at the pin pad before the reply comes.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace SoftPayTerminal
{
    public class Terminal
    {
        const char STX = '\x02', ETX = '\x03', ACK = '\x06', NAK = '\x15';
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        FileStream _port;
        readonly object _sync = new object();
        readonly Random _random = new Random();
        string _pending;        // reply frame waiting for ACK
        int _sends;
        Timer _late;
        int _invoice;

        /// <summary>Reply LRC also covers STX (a firmware variant).</summary>
        public bool LrcCoversStx { get; set; }

        public void Start(string device)
        {
            _port = new FileStream(device, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            new Thread(ReadLoop) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            try { _port.Close(); } catch (Exception) { }
        }

        static string Lrc(string s)
        {
            byte lrc = 0;
            foreach (char c in s)
                lrc ^= (byte)c;
            return ((char)lrc).ToString();
        }

        void Write(string s)
        {
            byte[] data = Latin1.GetBytes(s);
            lock (_sync)
            {
                _port.Write(data, 0, data.Length);
                _port.Flush();
            }
        }

        void ReadLoop()
        {
            var buffer = new byte[256];
            StringBuilder frame = null;
            bool lrcNext = false;
            try
            {
                for (int n; (n = _port.Read(buffer, 0, buffer.Length)) > 0;)
                    foreach (char c in Latin1.GetString(buffer, 0, n))
                    {
                        if (lrcNext)
                        {
                            string data = frame.ToString();
                            frame = null;
                            lrcNext = false;
                            bool ok = Lrc(data + ETX)[0] == c;
                            Write(ok ? ACK.ToString() : NAK.ToString());
                            Console.WriteLine("< " + data.TrimEnd() + (ok ? "" : " (bad LRC, NAK)"));
                            if (ok)
                                Handle(data);
                        }
                        else if (c == STX)
                            frame = new StringBuilder();
                        else if (frame != null && c == ETX)
                            lrcNext = true;
                        else if (frame != null)
                            frame.Append(c);
                        else if (c == ACK)
                            lock (_sync) _pending = null;
                        else if (c == NAK)
                            Resend();
                    }
            }
            catch (Exception ex)
            {
                Console.WriteLine("port closed: " + ex.Message);
            }
        }

        void Send(string data)
        {
            lock (_sync)
            {
                _pending = STX + data + ETX + Lrc((LrcCoversStx ? STX.ToString() : "") + data + ETX);
                _sends = 0;
            }
            Console.WriteLine("> " + data);
            Resend();
        }

        void Resend()
        {
            lock (_sync)
            {
                if (_pending == null || _sends == 3)
                    return;
                _sends++;
                Write(_pending);
            }
        }

        void Handle(string data)
        {
            lock (_sync)
            {
                _pending = null;
                if (_late != null)
                    _late.Dispose();
                _late = null;
            }
            string[] f = data.TrimEnd('\r', '\n').Split('^');
            var tags = new Dictionary<string, string>();
            for (int i = 0; i + 1 < f.Length; i += 2)
                tags[f[i]] = f[i + 1];
            string type, amountText, card;
            tags.TryGetValue("10001", out type);
            tags.TryGetValue("10007", out amountText);
            tags.TryGetValue("10022", out card);
            long amount;
            if (type == "0" && f.Length == 2)
                return;
            if (f.Length % 2 == 1 || !long.TryParse(amountText, out amount) || amount < 0)
            {
                Send("11010^102");
                return;
            }
            if (type == "66")
            {
                Send("11010^103");
                return;
            }
            if (type != "1" && type != "260" && type != "262" && type != "45")
            {
                Send("11010^102");
                return;
            }
            if (amount > 999999)
            {
                Send("11010^106");
                return;
            }
            bool debit = card == "65613";
            string pan = debit ? "4506441234567890" : "4111111111111111";
            DateTime now = DateTime.Now;
            string reply = "11001^" + new string('*', 12) + pan.Substring(12) + "^11002^" + now.AddYears(3).ToString("MMyy")
                + "^11003^" + amount
                + (amount % 100 == 51 ? "^11005^05" : "^11004^" + _random.Next(100000, 1000000))
                + "^11006^" + (debit ? "1" : "0") + "^11007^" + now.ToString("MMddyy") + "^11008^" + now.ToString("HHmmss")
                + "^11009^" + Interlocked.Increment(ref _invoice).ToString("000000")
                + "^11031^" + pan.Substring(0, 6) + "^11051^" + (debit ? "3" : "2");
            if (amount % 100 == 98)
                lock (_sync) _late = new Timer(s => Send(reply), null, 3000, Timeout.Infinite);
            else
                Send(reply);
        }

        static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: softpayterminal <serial device> [--lrc-stx]");
                return;
            }
            var terminal = new Terminal { LrcCoversStx = Array.IndexOf(args, "--lrc-stx") > 0 };
            terminal.Start(args[0]);
            Console.WriteLine("SoftPay terminal stand-in on " + args[0]);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}

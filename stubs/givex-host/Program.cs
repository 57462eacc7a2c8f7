// Stand-in for the Givex gift-card host that processor 015 reaches with ZenbeVia.MsgClient over
// TLS 1.2: one message per connection, STX + fields separated by FS (0x1C) + ETX, ISO-8859-1.
// Requests: 906 activate, 905 top-up, 901 redeem, 907 void (+ transaction id), 918 reversal
// (original message id or transaction id in the message id field), each
// "type FS lang FS msgId FS user FS password FS card FS amount"; 909 balance "909 FS lang FS msgId FS user FS card".
// Reply: "type FS msgId FS code FS ..."; code 0: transaction id "nnnnnnn:k", balance, expiry MMyy
// (909: balance, points, expiry); other codes: FS message. Card balances and transactions are kept in memory.
// Codes: 1 missing user or password; 2 card not active; 5 declined (an amount whose cents are 51);
// 6 unknown or already voided transaction, or a reversal's own record; 8 card already active (906 on
// an active card, the processor then resends as 905); 9 insufficient funds; 30 invalid amount or message type.
// An amount whose cents are 98 is answered after 3 s (to try timeouts).
// Start: mono givex-host.exe [port]   (default 47015; TLS with localhost.pfx beside the exe)
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace StandIns
{
    public sealed class GivexHost : IDisposable
    {
        class Trx { public string Id, MsgId, Type, Card; public decimal Amount; public bool Voided; }

        const char FS = '\u001C';
        static readonly Encoding Latin1 = Encoding.GetEncoding("ISO-8859-1");
        readonly object _lock = new object();
        readonly Dictionary<string, decimal> _cards = new Dictionary<string, decimal>();
        readonly List<Trx> _trx = new List<Trx>();
        readonly TcpListener _listener;
        readonly X509Certificate2 _cert;
        int _sequence = 1000000;
        public int Port { get; private set; }

        public GivexHost(int port, X509Certificate2 cert)
        {
            _cert = cert;
            _listener = TcpServer.Listen(port, Serve);
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
        }

        static void Main(string[] args)
        {
            string dir = Path.GetDirectoryName(typeof(GivexHost).Assembly.Location);
            using (var host = new GivexHost(args.Length > 0 ? int.Parse(args[0]) : 47015, new X509Certificate2(Path.Combine(dir, "localhost.pfx"), "stand-in")))
            {
                Console.WriteLine("Givex host stand-in on port " + host.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }

        void Serve(TcpClient client)
        {
            try
            {
                using (client)
                using (var ssl = new SslStream(client.GetStream(), false))
                {
                    ssl.AuthenticateAsServer(_cert, false, SslProtocols.Tls12, false);
                    var request = new StringBuilder();
                    var buffer = new byte[1024];
                    int n;
                    while (request.ToString().IndexOf('\u0003') < 0 && (n = ssl.Read(buffer, 0, buffer.Length)) > 0)
                        request.Append(Latin1.GetString(buffer, 0, n));
                    string[] f = request.ToString().Trim('\u0002', '\u0003').Split(FS);
                    if (f.Length > 6 && f[6].EndsWith(".98"))
                        Thread.Sleep(3000);
                    byte[] reply = Latin1.GetBytes("\u0002" + string.Join(FS.ToString(), Handle(f)) + "\u0003");
                    ssl.Write(reply, 0, reply.Length);
                    ssl.Flush();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("givex-host: " + ex.Message);
            }
        }

        /// <summary>Computes the reply fields for one request.</summary>
        public string[] Handle(string[] f)
        {
            string type = f[0], msgId = f.Length > 2 ? f[2] : "";
            Func<int, string, string[]> error = (code, text) => new[] { type, msgId, code.ToString(), text };
            bool balance = type == "909";
            string card = balance ? (f.Length > 4 ? f[4] : "") : (f.Length > 5 ? f[5] : "");
            if (f.Length < 4 || f[3].Length == 0 || (!balance && (f.Length < 5 || f[4].Length == 0)))
                return error(1, "Invalid user ID or password");
            decimal amount = 0;
            if (!balance && (f.Length < 7 || !decimal.TryParse(f[6], NumberStyles.Number, CultureInfo.InvariantCulture, out amount) || amount < 0))
                return error(30, "Invalid amount");
            string expiry = "12" + (DateTime.Today.Year + 5) % 100;
            lock (_lock)
            {
                decimal current;
                bool active = _cards.TryGetValue(card, out current);
                if (type == "909")
                    return active ? new[] { type, msgId, "0", Money(current), "0", expiry } : error(2, "Card not active");
                if (type == "906" && active)
                    return error(8, "Card already active");
                if (type != "906" && !active)
                    return error(2, "Card not active");
                if (amount % 1 == 0.51m)
                    return error(5, "Transaction declined");
                decimal change;
                switch (type)
                {
                    case "906":
                    case "905":
                        change = amount;
                        break;
                    case "901":
                        if (amount > current)
                            return error(9, "Insufficient funds");
                        change = -amount;
                        break;
                    case "907":
                    case "918":
                        string target = type == "907" ? (f.Length > 7 ? f[7] : "") : msgId;
                        Trx original = _trx.Find(t => t.Card == card && !t.Voided && t.Type != "918" && (t.Id.Split(':')[0] == target.Split(':')[0] || (type == "918" && t.MsgId == target)));
                        if (original == null)
                            return error(6, "Transaction not found");
                        change = original.Type == "901" ? original.Amount : -original.Amount;
                        if (current + change < 0)
                            return error(9, "Insufficient funds");
                        original.Voided = true;
                        break;
                    default:
                        return error(30, "Unsupported message type");
                }
                current += change;
                _cards[card] = current;
                var trx = new Trx { Id = (++_sequence) + ":" + (_trx.FindAll(t => t.Card == card).Count + 1), MsgId = msgId, Type = type, Card = card, Amount = amount };
                _trx.Add(trx);
                return new[] { type, msgId, "0", trx.Id, Money(current), expiry };
            }
        }

        static string Money(decimal value)
        {
            return value.ToString("0.00", CultureInfo.InvariantCulture);
        }

        public void Dispose()
        {
            _listener.Stop();
        }
    }
}

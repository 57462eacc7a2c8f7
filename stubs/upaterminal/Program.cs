// Stand-in for the networked card terminal with the framed JSON ECR interface that processor 018
// GlobalUPA drives. It is not the device: it is a small terminal of its own that computes every
// reply from the request and from its own journal.
//
// Start: mono out/stubs/upaterminal/upaterminal.exe [port]   (default 47018, on 127.0.0.1)
// Wire: raw TCP; each message is the bytes 02 0A, UTF-8 JSON, 0A 03 0A, written in one send.
//   For each {"message":"MSG","data":{"command":..}} the terminal answers {"message":"ACK"}, then
//   (150 ms later) a MSG with data.cmdResult.result "Success" or "Failed" (errorCode, errorMessage),
//   waits for the POS's ACK, then sends {"message":"READY"}.
// Rules of this terminal:
//   Sale approves baseAmount + tipAmount, Refund approves totalAmount, each with a new approvalCode,
//     tranNo and referenceNumber, kept in the journal under tranNo; the card read is INTERAC (group
//     DEBIT, tapped) ****0119 when the amount's cents end in 2, else VISA (CREDIT, inserted) ****1111.
//   Decline: cents ending in 51 -> host responseCode "51", DECLINED, gatewayResponseCode 51, total 0.00.
//   Cancel: cents ending in 55 -> Failed, errorCode APP001 (cancelled by the customer).
//   Lost READY: cents ending in 97 -> the result is sent and acknowledged, then the terminal
//     closes the connection without READY.
//   Void looks tranNo up in the journal; unknown or already voided -> Failed, TRAN001.
//   EODProcessing closes the batch (totals of approved, unvoided entries); an empty batch -> Failed, BATCH001.
//   Any other command -> Failed, PARM001.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using StandIns;
using Newtonsoft.Json.Linq;

namespace UpaTerminal
{
    public class Terminal
    {
        class Txn
        {
            public string Command, TranNo, Auth, Card = "";
            public decimal Total, Tip;
            public bool Voided;
        }

        static readonly byte[] Stx = { 0x02, 0x0A }, Etx = { 0x0A, 0x03, 0x0A };
        readonly object _sync = new object();
        readonly Dictionary<string, Txn> _journal = new Dictionary<string, Txn>();
        readonly Random _random = new Random();
        TcpListener _listener;
        int _tranNo = 100, _batch = 1;

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 47018;
            new Terminal().Start(port);
            Console.WriteLine("upaterminal listening on 127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start(int port)
        {
            _listener = TcpServer.Listen(port, Serve);
        }

        public void Stop()
        {
            _listener.Stop();
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    NetworkStream stream = client.GetStream();
                    stream.ReadTimeout = 30000;
                    while (true)
                    {
                        JObject request = ReadFrame(stream);
                        if (request == null)
                            return;
                        if ((string)request["message"] != "MSG")
                            continue;
                        Send(stream, new JObject { ["message"] = "ACK" });
                        Thread.Sleep(150);
                        bool ready;
                        Send(stream, Handle((JObject)request["data"], out ready));
                        ReadFrame(stream); // the POS's ACK
                        if (!ready)
                            return;
                        Send(stream, new JObject { ["message"] = "READY" });
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("!! " + ex.Message);
                }
            }
        }

        static JObject ReadFrame(NetworkStream stream)
        {
            var frame = new MemoryStream();
            while (frame.Length < Stx.Length + Etx.Length || !frame.ToArray().Skip((int)frame.Length - Etx.Length).SequenceEqual(Etx))
            {
                int b = stream.ReadByte();
                if (b < 0)
                    return null;
                frame.WriteByte((byte)b);
            }
            byte[] data = frame.ToArray();
            string json = Encoding.UTF8.GetString(data, Stx.Length, data.Length - Stx.Length - Etx.Length);
            Console.WriteLine("<- " + json);
            return JObject.Parse(json);
        }

        static void Send(NetworkStream stream, JObject message)
        {
            string json = message.ToString(Newtonsoft.Json.Formatting.None);
            Console.WriteLine("-> " + json);
            byte[] data = Stx.Concat(Encoding.UTF8.GetBytes(json)).Concat(Etx).ToArray();
            stream.Write(data, 0, data.Length);
        }

        static JObject Failed(JObject reply, string code, string text)
        {
            reply["cmdResult"] = new JObject { ["result"] = "Failed", ["errorCode"] = code, ["errorMessage"] = text };
            return new JObject { ["message"] = "MSG", ["data"] = reply };
        }

        JObject Handle(JObject request, out bool ready)
        {
            lock (_sync)
            {
                ready = true;
                string command = (string)request["command"];
                var reply = new JObject { ["command"] = command, ["requestId"] = request["requestId"], ["EcrId"] = request["EcrId"] };
                JToken transaction = request.SelectToken("data.transaction") ?? new JObject();
                Txn txn;
                string card;
                switch (command)
                {
                    case "Sale":
                    case "Refund":
                        decimal amount = command == "Sale"
                            ? Amount(transaction["baseAmount"]) + Amount(transaction["tipAmount"])
                            : Amount(transaction["totalAmount"]);
                        int cents = (int)(Amount(command == "Sale" ? transaction["baseAmount"] : transaction["totalAmount"]) * 100) % 100;
                        if (cents == 55)
                            return Failed(reply, "APP001", "Transaction cancelled by the customer");
                        ready = cents != 97;
                        card = cents % 10 == 2 ? "INTERAC" : "VISA";
                        txn = new Txn { Command = command, TranNo = (++_tranNo).ToString(), Total = amount, Card = card };
                        if (command == "Sale")
                            txn.Tip = Amount(transaction["tipAmount"]);
                        if (cents == 51)
                        {
                            txn.Total = txn.Tip = 0;
                            return Result(reply, txn, "51", "DECLINED", 51);
                        }
                        txn.Auth = _random.Next(100000, 1000000).ToString();
                        _journal[txn.TranNo] = txn;
                        return Result(reply, txn, "00", "APPROVAL", 0);
                    case "Void":
                        if (!_journal.TryGetValue((string)transaction["tranNo"] ?? "", out txn) || txn.Voided)
                            return Failed(reply, "TRAN001", "Transaction not found");
                        txn.Voided = true;
                        return Result(reply, new Txn { TranNo = (++_tranNo).ToString(), Total = txn.Total, Auth = txn.Auth, Card = txn.Card }, "00", "VOIDED", 0);
                    case "EODProcessing":
                        var open = _journal.Values.Where(t => !t.Voided).ToList();
                        if (open.Count == 0)
                            return Failed(reply, "BATCH001", "Empty batch");
                        decimal net = open.Sum(t => t.Command == "Sale" ? t.Total : -t.Total);
                        _journal.Clear();
                        return Result(reply, new Txn { TranNo = (_batch++).ToString(), Total = net, Auth = open.Count.ToString() }, "00", "BATCH CLOSED", 0);
                    default:
                        return Failed(reply, "PARM001", "Unrecognized message");
                }
            }
        }

        static decimal Amount(JToken value)
        {
            return value == null ? 0m : decimal.Parse((string)value, CultureInfo.InvariantCulture);
        }

        JObject Result(JObject reply, Txn txn, string code, string text, int gatewayCode)
        {
            string card = txn.Card;
            bool debit = card == "INTERAC";
            reply["cmdResult"] = new JObject { ["result"] = "Success" };
            reply["data"] = new JObject
            {
                ["host"] = new JObject
                {
                    ["responseCode"] = code,
                    ["responseText"] = text,
                    ["gatewayResponseCode"] = gatewayCode,
                    ["approvalCode"] = txn.Auth,
                    ["tranNo"] = txn.TranNo,
                    ["referenceNumber"] = _random.Next(100000, 1000000).ToString() + txn.TranNo.PadLeft(6, '0'),
                    ["respDateTime"] = DateTime.Now.ToString("MM/dd/yy h:mm tt", CultureInfo.InvariantCulture),
                    ["totalAmount"] = txn.Total.ToString("0.00", CultureInfo.InvariantCulture),
                    ["tipAmount"] = txn.Tip.ToString("0.00", CultureInfo.InvariantCulture),
                },
                ["payment"] = new JObject
                {
                    ["cardType"] = card,
                    ["cardGroup"] = card == "" ? "" : debit ? "DEBIT" : "CREDIT",
                    ["cardAcquisition"] = card == "" ? "" : debit ? "TAP" : "INSERT",
                    ["maskedPan"] = card == "" ? "" : debit ? "************0119" : "************1111",
                },
            };
            return new JObject { ["message"] = "MSG", ["data"] = reply };
        }
    }
}

// Stand-in for the Android payment terminal that processor 027 (OMNIBridge) reaches in LOCAL mode:
// it listens on TCP (default port 9876, or the first argument), reads one request per connection framed as
// 6 ASCII digits of length + the processor's <ReqInfo> XML, and answers in the same framing with a <RespInfo>.
// Rules (amounts, balances, decline rule) are in AndroidTerminal.cs.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ZenbeVia;

namespace AndroidTerminalStandIn
{
    static class Program
    {
        static readonly AndroidTerminal Terminal = new AndroidTerminal();

        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 9876;
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("android-terminal listening on 127.0.0.1:" + port);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    var stream = client.GetStream();
                    stream.ReadTimeout = 30000;
                    int length = int.Parse(Encoding.ASCII.GetString(ReadExactly(stream, 6)));
                    string xml = Encoding.UTF8.GetString(ReadExactly(stream, length));
                    Console.WriteLine("ANDROID <- " + xml);
                    var req = new ProcessorRequestParamCrDB();
                    req.DeSerializeXMLRequest(xml);
                    string amount = string.IsNullOrWhiteSpace(req.Amount) ? "0" : req.Amount;
                    long cents = amount.Contains(".") ? (long)(decimal.Parse(amount) * 100) : long.Parse(amount);
                    string reply = Terminal.Process(AndroidTerminal.ActionName(req.Action), cents, req.CardNumber, req.MessageIdentifier,
                        req.VoidOrigInvoiceNo, req.VoidOrigTrxRefNumber).SerializeResponse();
                    Console.WriteLine("ANDROID -> " + reply);
                    byte[] body = Encoding.UTF8.GetBytes(reply);
                    byte[] head = Encoding.ASCII.GetBytes(body.Length.ToString().PadLeft(6, '0'));
                    stream.Write(head, 0, head.Length);
                    stream.Write(body, 0, body.Length);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("ANDROID error: " + ex.Message);
                }
            }
        }

        static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) <= 0) throw new IOException("connection closed");
            return buffer;
        }
    }
}

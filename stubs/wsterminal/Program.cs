// Stand-in for the WebSocket JSON payment terminals that two processors drive (no real device here):
//   ws://127.0.0.1:<port>/                 NUA-style terminal of 022 IngenicoNUA  (NuaTerminal.cs)
//   ws://127.0.0.1:<port>/tsi/v1/payment   TSI-style terminal of 024 TetraV2      (TsiTerminal.cs)
// Start: mono wsterminal.exe [port]   (default 47310, listens on 127.0.0.1 only). Each message in and out is printed.
// Replies are computed from the request: approved amount = requested amount, a generated authorization code and
// reference number, a journal of the open batch (void looks the reference up, settlement totals and clears it).
// Decline rules (the cents of the requested amount):
//   ..51 declined by host/card   ..52 cancelled by the customer   ..53 customer input timed out
//   ..54 (TSI) approved, but the result reports function_not_completed; a recall returns the approval
//   ..55 (TSI) the terminal acks and then never answers (the processor times out and recalls the last transaction)
// Amounts of 50.00 or more ask for a signature. See each terminal file for its message shapes.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace WsTerminal
{
    internal static class Program
    {
        private static readonly object LogLock = new object();

        internal static void Log(string text)
        {
            lock (LogLock)
            {
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text);
            }
        }

        private static int Main(string[] args)
        {
            int port = 47310;
            if (args.Length > 0 && !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: wsterminal.exe [port]");
                return 1;
            }
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Log("wsterminal listening on 127.0.0.1:" + port);
            var nua = new NuaTerminal();
            var tsi = new TsiTerminal();
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() =>
                {
                    try
                    {
                        using (var conn = WsConnection.Accept(client))
                        {
                            if (conn == null) return;
                            Log("connect " + conn.Path);
                            if (conn.Path == "/tsi/v1/payment") tsi.Serve(conn);
                            else if (conn.Path == "/") nua.Serve(conn);
                            else Log("unknown path, closing");
                        }
                    }
                    catch (Exception ex)
                    {
                        Log("connection error: " + ex.Message);
                    }
                    finally
                    {
                        client.Close();
                    }
                }) { IsBackground = true }.Start();
            }
        }
    }
}

// Part of the TCP stand-ins (compiled into each by relative path): the listener on 127.0.0.1 that hands
// each connection to the stand-in on a pool thread until the listener is stopped.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace StandIns
{
    internal static class TcpServer
    {
        public static TcpListener Listen(int port, Action<TcpClient> serve)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                while (true)
                {
                    TcpClient client;
                    try { client = listener.AcceptTcpClient(); } catch { return; }
                    ThreadPool.QueueUserWorkItem(_ => serve(client));
                }
            }) { IsBackground = true }.Start();
            return listener;
        }
    }
}

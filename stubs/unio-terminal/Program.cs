// Stand-in for the UNIO (Android) terminal of processor 001 (see UnioTerminal.cs for the protocol and its rules).
// Start: mono out/stubs/unio-terminal/unio-terminal.exe <terminal port, 0 = any> <processor UNIO port P> [--tls]
using System;
using System.Threading;

namespace UnioTerminal
{
    static class Program
    {
        static void Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("usage: unio-terminal.exe <terminal port> <processor UNIO port> [--tls]");
                Environment.ExitCode = 1;
                return;
            }

            using (var terminal = new Terminal(int.Parse(args[0]), "127.0.0.1", int.Parse(args[1]), Array.IndexOf(args, "--tls") >= 0))
            {
                Console.WriteLine("unio-terminal listening on 127.0.0.1:" + terminal.Port);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}

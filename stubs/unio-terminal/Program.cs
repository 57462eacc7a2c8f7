// Stand-in for the UNIO (Android) terminal of processor 001 (see UnioTerminal.cs for the protocol and its rules).
// Start: mono out/stubs/unio-terminal/unio-terminal.exe <terminal port, 0 = any> <processor UNIO port P> [--tls]
//   [--pay <server> <table|-> <check|-> <CASH|CREDITDEBIT|GIFTCARD> [amount to pay]]: plays one pay-at-table visit
//   (PayAtTable), prints each screen the processor sent, one a line, and exits.
using System;
using System.Threading;
using System.Xml.Linq;

namespace UnioTerminal
{
    static class Program
    {
        static void Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("usage: unio-terminal.exe <terminal port> <processor UNIO port> [--tls] [--pay <server> <table|-> <check|-> <tender> [amount]]");
                Environment.ExitCode = 1;
                return;
            }

            using (var terminal = new Terminal(int.Parse(args[0]), "127.0.0.1", int.Parse(args[1]), Array.IndexOf(args, "--tls") >= 0))
            {
                Console.WriteLine("unio-terminal listening on 127.0.0.1:" + terminal.Port);
                int pay = Array.IndexOf(args, "--pay");
                if (pay < 0)
                    Thread.Sleep(Timeout.Infinite);
                else
                {
                    var visit = new Terminal.Visit
                    {
                        Server = args[pay + 1], Table = args[pay + 2] == "-" ? null : args[pay + 2], Check = args[pay + 3] == "-" ? null : args[pay + 3],
                        Method = args[pay + 4].ToUpper(), AmountToPay = args.Length > pay + 5 ? args[pay + 5] : string.Empty
                    };
                    foreach (XElement screen in terminal.PayAtTable(visit))
                        Console.WriteLine(screen.ToString(SaveOptions.DisableFormatting));
                }
            }
        }
    }
}

// Example host for library 046: calls the custom payment entry points the way the host POS does
// (XML in, pointer to an ANSI string out, which the caller frees) and prints each answer.
// Renvolia.ini (RenvoliaHost/RenvoliaPort) is read from the current folder; run it from out/.
using System;
using System.Runtime.InteropServices;

static class Program
{
    static string Call(Func<string, IntPtr> entry, string xml)
    {
        IntPtr p = entry(xml);
        try { return Marshal.PtrToStringAnsi(p); }
        finally { Marshal.FreeCoTaskMem(p); }
    }

    static void Main(string[] args)
    {
        string amount = args.Length > 0 ? args[0] : "12.34";
        string transNum = args.Length > 1 ? args[1] : DateTime.Now.ToString("HHmmss");
        string sale = $"<CustomPayment><Amount>{amount}</Amount><TAX1>0.62</TAX1><TransNum>{transNum}</TransNum><StationNumber>1</StationNumber></CustomPayment>";
        string refund = $"<CustomPayment><Amount>-{amount}</Amount><TransNum>{transNum}R</TransNum><StationNumber>1</StationNumber></CustomPayment>";

        Console.WriteLine("Authorize (sale):   " + Call(VelviVo.VelviVo.Authorize, sale));
        Console.WriteLine("Authorize (refund): " + Call(VelviVo.VelviVo.Authorize, refund));
        Console.WriteLine("Authorize (bad):    " + Call(VelviVo.VelviVo.Authorize, "<CustomPayment><Amount>0</Amount></CustomPayment>"));
        foreach (string type in new[] { "1", "8", "5" })
            Console.WriteLine($"Admin ({type}):          " + Call(VelviVo.VelviVo.Admin, $"<CustomPayment><RequestType>{type}</RequestType></CustomPayment>"));
        Console.WriteLine("Admin (4, void):    " + Call(VelviVo.VelviVo.Admin, $"<CustomPayment><RequestType>4</RequestType><TransNum>{transNum}</TransNum><AuthCode>000000</AuthCode></CustomPayment>"));
        Console.WriteLine("Gift:               " + Call(VelviVo.VelviVo.Gift, "<CustomPayment><Amount>5.00</Amount></CustomPayment>"));
    }
}

// Example host for plug-in 045: does what the Galvatro POS engine does with a registered plug-in. It creates the class
// registered under the plug-in CLSID, then calls Init, SetConfiguration (the shipped GalvatroMain.xml and GalvatroLocal.ini),
// Open with an IPOS that records what it is told, Login, BeginTransaction and Tender, and pumps the UI thread's messages
// until the plug-in calls TenderCompletion. Run from out/: mono GalvatroExample.exe [amount] [CREDIT|DEBIT|REVERSAL]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using IPOSPlugin;

namespace GalvatroExample
{
    /// <summary>The engine side handed to the plug-in: records every call and answers Res=0.</summary>
    public class RecordingPOS : IPOS_4_1_3
    {
        public readonly List<string> Calls = new List<string>();
        public string Completion;

        private void Record(string name, string inParams, out string outParams)
        {
            lock (Calls) Calls.Add(name + " " + inParams);
            Console.WriteLine("IPOS." + name + " " + inParams);
            outParams = "{Res=0}";
        }

        public void DisplayMessage(string i, out string o) => Record("DisplayMessage", i, out o);
        public void Prompt(string i, out string o) => Record("Prompt", i, out o);
        public void PromptList(string i, ref string o) => Record("PromptList", i, out o);
        public void Discount(string i, out string o) => Record("Discount", i, out o);
        public void RemoveDiscount(string i, out string o) => Record("RemoveDiscount", i, out o);
        public void PluginItemSold(string i, out string o) => Record("PluginItemSold", i, out o);
        public void Receipt(string i, ref string o) => Record("Receipt", i, out o);
        public void TenderCompletion(string i, ref string o) { Completion = i; Record("TenderCompletion", i, out o); }
        public void GenericFunctionCompletion(string i, out string o) => Record("GenericFunctionCompletion", i, out o);
        public void ReadCardCompletion(string i, out string o) => Record("ReadCardCompletion", i, out o);
        public void AbortAsyncOperation(string i, out string o) => Record("AbortAsyncOperation", i, out o);
    }

    public static class Engine
    {
        public static readonly Guid PluginClsid = new Guid("3F24C651-528E-46F3-8613-DF88B4842EBD");

        /// <summary>Creates the class registered under the plug-in CLSID from the plug-in assembly, as the engine does.</summary>
        public static IPOSTransactionExtension_5_0_5 CreatePlugin(string pluginDll)
        {
            Type type = Assembly.LoadFrom(pluginDll).GetTypes().First(t => t.IsClass && t.GUID == PluginClsid);
            return (IPOSTransactionExtension_5_0_5)Activator.CreateInstance(type);
        }

        /// <summary>Tender, then pump this (UI) thread's messages until TenderCompletion or the timeout; returns AfterTender's block.</summary>
        public static string Tender(IPOSTransactionExtension_5_0_5 plugin, RecordingPOS pos, string tenderParams, int timeoutMs, out string tenderOut)
        {
            pos.Completion = null;
            plugin.Tender(tenderParams, out tenderOut);
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMs);
            while (pos.Completion == null && tenderOut.Contains("Res=0") && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            plugin.AfterTender("{}", out string after);
            return after;
        }

        public static void Main(string[] args)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            string amount = args.Length > 0 ? args[0] : "12.34";
            string card = args.Length > 1 ? args[1] : "CREDIT";

            var plugin = CreatePlugin(Path.Combine(dir, "Galvatro.POS.Plugin.Renvolia.dll"));
            plugin.Init("{ParamsVersion=1.8,SystemLang=en}", out string o);
            Console.WriteLine("Init: " + o);
            plugin.SetConfiguration($"{{MainIniFile='{Path.Combine(dir, "GalvatroMain.xml")}',LocalIniFile='{Path.Combine(dir, "GalvatroLocal.ini")}',StoreNumb=1,TermNumb=1}}", out o);
            var pos = new RecordingPOS();
            plugin.Open(pos, "{}", out o);
            Console.WriteLine("Open: " + o);
            plugin.Login("{CashierID=7,CashierLang=en,CashierName=Alex,CashierNumb=7}", out o);
            plugin.BeginTransaction($"{{TransNumb={DateTime.Now:HHmmss}}}", out o);
            string after = Tender(plugin, pos, $"{{TenderFunction=104,TenderAmount={amount},RemainingToPay={amount},SaleTotalAmount={amount},CardArgument={card},ContextID=1}}", 70000, out o);
            Console.WriteLine("Tender: " + o);
            Console.WriteLine("AfterTender: " + after);
            plugin.EndTransaction("{}", out o);
            plugin.Close("{}", out o);
        }
    }
}

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using BeldeTra;
using ca.renvolia.SynoRex;
using Xunit;

namespace BeldeTra.Tests
{
    /// <summary>
    /// The HTTP table-pay host (WebServiceHost on the TablePay port of a TablePay platform): a terminal posts to it and
    /// the service drives that terminal through the platform's processor (017, launched by the service) and the
    /// cgi.html terminal stand-in (its own process; what it shows is read from its output).
    /// </summary>
    [Collection("service")]
    public class HttpTablePayHostTests : IDisposable
    {
        readonly Process terminal;
        readonly List<string> shown = new List<string>();
        readonly int terminalPort = FreePort(), platformPort = FreePort(), httpPort = FreePort();
        readonly string previousProvider = GlobalParams.TABLEPAYSetup.Provider;
        readonly object previousTerminalPort = ServiceFixture.Scalar("SELECT [port_number] FROM [tblTerminal] WHERE [terminal_id]='T1'");

        static int FreePort()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        static bool Listens(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        public HttpTablePayHostTests(ServiceFixture fixture)
        {
            terminal = Process.Start(new ProcessStartInfo(Path.Combine(fixture.InstallDir, "cgiterminal.exe"), terminalPort.ToString())
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            // The screens (menus and inputs) that the terminal is asked to show; SetParam, sent at the processor's start, is not one.
            terminal.OutputDataReceived += (s, e) => { if (e.Data != null && e.Data.StartsWith("<- /cgi.html") && !e.Data.Contains("<SetParam")) lock (shown) shown.Add(e.Data); };
            terminal.BeginOutputReadLine();
            Assert.True(ServiceFixture.WaitFor(() => Listens(terminalPort), 15000), "the terminal stand-in listens");

            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + terminalPort + " WHERE [terminal_id]='T1'");
            DBServer.ExecuteNonQuery("INSERT INTO tblPlatform (platform_code, platform_name, file_name, platform_port, tablepay_port, platform_available, platform_enable, allow_credit, allow_debit, allow_cashback, merchant_id, company_id, auth_key, host_server, host_port, host_backup, host_user, host_password, client_id, conversion_no, manual_entry, prompt_for_tip, telephone_mail_order, tablepay_host_locale) " +
                "VALUES ('GLOBALPATT', 'Global PATT', 'GlobalCalmevikPATTZSeries', " + platformPort + ", " + httpPort + ", 2, 2, 1, 1, 0, '', '', '', '', 0, '', '', '', '', '', 0, 0, 0, 0)");
            PAYLinqSvc.LoadPlatforms();
            RenvoliaPlatform platform = GlobalParams.Platforms["GLOBALPATT"];
            // What PAYLinqSvc.StartService does for each platform.
            GlobalParams.LaunchProviderProcessor(platform);
            TablePayWebServiceHost.Listen4TerminalReq(platform);
            Assert.True(ServiceFixture.WaitFor(() => Listens(platformPort), 15000), "the platform's processor listens");
        }

        public void Dispose()
        {
            // The host's flow runs on its own threads and launches the processor again when it is not running.
            ServiceFixture.WaitFor(() => GlobalParams.TerminalInUse.Count == 0, 20000);
            System.Threading.Thread.Sleep(500);
            TablePayWebServiceHost.ShutdownTabSvrHost();
            string processor = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GlobalCalmevikPATTZSeries.exe");
            foreach (string dir in Directory.GetDirectories("/proc").Where(d => char.IsDigit(Path.GetFileName(d)[0])))
            {
                try
                {
                    if (File.ReadAllText(Path.Combine(dir, "cmdline")).Contains(processor))
                    {
                        using (Process p = Process.GetProcessById(int.Parse(Path.GetFileName(dir)))) { p.Kill(); p.WaitForExit(5000); }
                    }
                }
                catch (Exception) { }
            }
            try { terminal.Kill(); terminal.WaitForExit(5000); } catch (InvalidOperationException) { }
            terminal.Dispose();
            DBServer.ExecuteNonQuery("DELETE FROM [tblPlatform] WHERE [platform_code]='GLOBALPATT'");
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [port_number]=" + Convert.ToInt32(previousTerminalPort) + " WHERE [terminal_id]='T1'");
            PAYLinqSvc.LoadPlatforms();
            TablePaySettings tablePay = GlobalParams.TABLEPAYSetup;
            tablePay.Provider = previousProvider;
            GlobalParams.TABLEPAYSetup = tablePay;
            GlobalParams.TerminalInUse.Clear();
        }

        int Post(string path, string contentType, string body)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create("http://127.0.0.1:" + httpPort + path);
            request.Method = "POST";
            request.ContentType = contentType;
            byte[] data = Encoding.UTF8.GetBytes(body);
            using (Stream s = request.GetRequestStream()) s.Write(data, 0, data.Length);
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse()) return (int)response.StatusCode;
            }
            catch (WebException ex) when (ex.Response != null)
            {
                return (int)((HttpWebResponse)ex.Response).StatusCode;
            }
        }

        string[] Screens(int count)
        {
            ServiceFixture.WaitFor(() => { lock (shown) return shown.Count >= count; }, 20000);
            lock (shown) return shown.ToArray();
        }

        [Fact]
        public void TerminalPostIsDrivenThroughTheProcessorToThePosQuery()
        {
            // The terminal at 127.0.0.1 (T1) posts without clerk, table or ticket: the service asks for them.
            Assert.Equal(200, Post("/RequestTransactionXML", "text/xml", "<request><clerk_id></clerk_id><table_num></table_num><ticket_num></ticket_num></request>"));
            string[] screens = Screens(4);
            Assert.True(screens.Length >= 4, "screens shown: " + string.Join(" | ", screens));
            Assert.Contains("<UserChoice title=\"Select Method\" count=\"2\"><Choice>By Table</Choice><Choice>By Check</Choice></UserChoice>", screens[0]);
            Assert.Contains("<UserInput title=\"Server Number:\" type=\"n\" maxlen=\"10\" >", screens[1]);
            // The stand-in takes "By Table": the table, not the check, is asked for.
            Assert.Contains("<UserInput title=\"Table Number:\" type=\"n\" maxlen=\"10\" >", screens[2]);
            // No POS is configured on a fresh installation: the POS query fails and its text is shown on the terminal.
            Assert.Contains("type=\"i\"", screens[3]);
            Assert.Contains("Unknown POS Interface", screens[3]);
            Assert.True(ServiceFixture.WaitFor(() => GlobalParams.TerminalInUse.Count == 0), "the terminal is free again");
        }

        [Fact]
        public void PostWithClerkTableAndTicketLeavesTheTerminalFree()
        {
            // Clerk, table and ticket given: the host answers without driving the terminal, so a later post is served.
            Assert.Equal(200, Post("/RequestTransactionXML", "text/xml", "<request><clerk_id>11</clerk_id><table_num>21</table_num><ticket_num>3001</ticket_num></request>"));
            Assert.Equal(200, Post("/RequestTransactionXML", "text/xml", "<request><clerk_id></clerk_id><table_num></table_num><ticket_num></ticket_num></request>"));
            string[] screens = Screens(1);
            Assert.True(screens.Length >= 1, "the later post is not served");
            Assert.Contains("<UserChoice title=\"Select Method\"", screens[0]);
        }

        [Fact]
        public void TableIsChargedInCashAndTheReceiptPrintedOnTheTerminal()
        {
            TablePaySettings saved = GlobalParams.TABLEPAYSetup;
            RestaurantPosStandIn.RestaurantPos pos = new RestaurantPosStandIn.RestaurantPos();
            try
            {
                // No prompts (PT_REQ_* off); the POS has one open check (3002, table 21, 18.00); cash is the only payment type.
                foreach (string name in new[] { "PT_REQ_CASHIER", "PT_REQ_TABLE", "PT_REQ_CHECK" })
                    DBServer.ExecuteNonQuery("INSERT INTO [tblServicesExt] ([s_name], [s_value]) VALUES ('" + name + "', 'False')");
                // The charge's own request (30/15) names its terminal: kept as given on a PATT installation.
                DBServer.ExecuteNonQuery("INSERT INTO [tblServicesExt] ([s_name], [s_value]) VALUES ('PT_PATTTYPE', 'True')");
                DBServer.ExecuteNonQuery("INSERT INTO [tblPaymentType] ([payment_code], [payment_desc]) VALUES ('CASH', 'Cash')");
                PAYLinqSvc.LoadSettings();
                Assert.False(GlobalParams.Platforms["GLOBALPATT"].PATTTable);
                foreach (RestaurantPosStandIn.RestaurantPos.Check c in pos.Checks) c.Closed = c.Number != "3002";
                TablePaySettings setup = GlobalParams.TABLEPAYSetup;
                setup.InterfaceType = "PTREE";
                setup.PosIP = "127.0.0.1";
                setup.PosPort = pos.ServeTcp(0, pos.StandardIP);
                GlobalParams.TABLEPAYSetup = setup;

                Assert.Equal(200, Post("/RequestTransactionXML", "text/xml", "<request><clerk_id></clerk_id><table_num></table_num><ticket_num></ticket_num></request>"));
                string[] screens = Screens(4);
                Assert.True(screens.Length >= 4, "screens shown: " + string.Join(" | ", screens));
                Assert.Contains("<UserChoice title=\"Table 21\" count=\"1\"><Choice>3002         18.00</Choice>", screens[0]);
                Assert.Contains("Amount Due: 18.00", screens[1]);
                Assert.Contains("Change Due: 0.00", screens[2]);
                Assert.StartsWith("<- /cgi.html Printer=", screens[3]);
                Assert.Contains("CASH SALE", screens[3]);
                Assert.True(ServiceFixture.WaitFor(() => pos.Checks.Single(c => c.Number == "3002").Closed, 20000), "the payment is posted to the POS");
                Assert.True(ServiceFixture.WaitFor(() => Convert.ToInt32(ServiceFixture.Scalar("SELECT COUNT(*) FROM [tblTablePurchase]")) == 0), "the paid check is no longer stored");
                // Paid in full: the charge ends (the check is not offered again) and frees the terminal.
                Assert.True(ServiceFixture.WaitFor(() => GlobalParams.TerminalInUse.Count == 0, 20000), "the terminal is free again");
                Assert.Equal(4, Screens(4).Length);
            }
            finally
            {
                ServiceFixture.WaitFor(() => GlobalParams.TerminalInUse.Count == 0, 20000);
                GlobalParams.TABLEPAYSetup = saved;
                pos.Dispose();
                DBServer.ExecuteNonQuery("DELETE FROM [tblServicesExt] WHERE [s_name] LIKE 'PT_REQ_%' OR [s_name]='PT_PATTTYPE'");
                DBServer.ExecuteNonQuery("DELETE FROM [tblPaymentType]");
                DBServer.ExecuteNonQuery("DELETE FROM [tblTablePurchase]");
                DBServer.ExecuteNonQuery("UPDATE [tblResponse] SET [acked]=1 WHERE [acked]=0");
            }
        }

        [Fact]
        public void PostsFromUnknownTerminalsAreRefused()
        {
            // JSON as the terminal sends it, with a register id (GPRS id) that no terminal has.
            Assert.Equal(412, Post("/", "text/plain", "{\"tpn\":\"1\",\"clerk_id\":0,\"table_num\":0,\"ticket_num\":0,\"RegisterId\":\"R-UNKNOWN\",\"AuthKey\":\"K\"}"));
            Assert.Equal(200, Post("/AddUpdateIPAddressXML", "text/xml", "<request><ip>127.0.0.1</ip></request>"));
            Assert.Equal(404, Post("/Nothing", "text/xml", "<request/>"));
            Assert.Empty(Screens(0));
        }
    }
}

/*
 * Runs pay at table end to end through the service. Each test adds a TABLEPAY platform row for one
 * processor, points the TablePay setup at a RestaurantPos served on a free port, and has the
 * service launch the processor. It then pays a check from a terminal program and checks the
 * balance the POS keeps. xUnit creates a new instance of this class for every test, so each test
 * starts one processor, and Dispose removes the row, the processes and the setup change before the
 * next test.
 */
using System;
using System.Diagnostics;
using System.Linq;
using BeldeTra;
using BeldeTra.Tests;
using RestaurantPosStandIn;
using Xunit;

namespace TablePayProcessors.Tests
{
    /// <summary>
    /// Pay at table through the service (033, started by BeldeTra.Tests' ServiceFixture): a tblPlatform row with TablePay on
    /// (platform_enable 3) for the processor, which the service launches as at its start (tablepayhostport = its POS port),
    /// the POS (PTREE, standard IP) served by restaurant-pos; the terminal is the seeded T1 (127.0.0.1, serial M5000-01 for 025).
    /// </summary>
    public class ServiceTablePayTests : IClassFixture<ServiceFixture>, IDisposable
    {
        readonly RestaurantPos pos = new RestaurantPos();
        /// <summary>
        /// Read when the test instance is built, before Launch changes the setup, so Dispose can
        /// put it back.
        /// </summary>
        readonly TablePaySettings savedSetup = GlobalParams.TABLEPAYSetup;
        readonly int platformPort = Launched.FreePort(), tablePayPort = Launched.FreePort(), terminalPort = Launched.FreePort();
        Launched terminal;
        string fileName;

        void Launch(string processor)
        {
            fileName = processor;
            DBServer.ExecuteNonQuery("UPDATE [tblTerminal] SET [serialNumber]='M5000-01' WHERE [terminal_id]='T1'");
            DBServer.ExecuteNonQuery("INSERT INTO tblPlatform (platform_code, platform_name, file_name, platform_port, tablepay_port, platform_available, platform_enable, allow_credit, allow_debit, allow_cashback, merchant_id, company_id, auth_key, host_server, host_port, host_backup, host_user, host_password, client_id, conversion_no, manual_entry, prompt_for_tip, telephone_mail_order, tablepay_host_locale) " +
                "VALUES ('TABLEPAY', 'TablePay', '" + processor + "', " + platformPort + ", " + tablePayPort + ", 3, 3, 1, 1, 0, '', '', '', '', 0, '', '', '', '', '', 0, 0, 0, 0)");
            // Reloading makes GlobalParams.Platforms hold the new row before it is launched.
            PAYLinqSvc.LoadPlatforms();
            TablePaySettings setup = GlobalParams.TABLEPAYSetup;
            setup.InterfaceType = "PTREE";
            setup.PosIP = "127.0.0.1";
            // ServeTcp with 0 gets a free port, which becomes PosPort; the setup is assigned back
            // to GlobalParams so the launch below reads it.
            setup.PosPort = pos.ServeTcp(0, pos.StandardIP);
            GlobalParams.TABLEPAYSetup = setup;
            GlobalParams.LaunchProviderProcessor(GlobalParams.Platforms["TABLEPAY"]);
            // Launch returns only once the processor's platform port accepts a TCP connection,
            // within 30 seconds; a refused connect counts as not ready yet.
            Assert.True(ServiceFixture.WaitFor(() => { try { using (new System.Net.Sockets.TcpClient("127.0.0.1", platformPort)) return true; } catch (System.Net.Sockets.SocketException) { return false; } }, 30000));
        }

        [Fact]
        public void Quanedor008_PaysTheCheckOnTheTerminal_AndPostsItToThePos_AnUnknownCheckIsC01()
        {
            Launch("ca.renvolia.paymentprocessors.Quanedor");
            terminal = new Launched("spsiterminal.exe", terminalPort.ToString(), terminalPort);
            Assert.Contains(" 73=01 11=000", terminal.Command("check 127.0.0.1 " + tablePayPort + " 3004 12", "TABLEPAY"));
            // The terminal's reply alone is not enough: check 3004 in the POS must end with
            // balance 0.
            Assert.Equal(0, pos.Checks.Single(c => c.Number == "3004").Balance);
            Assert.EndsWith(" 11=C01", terminal.Command("check 127.0.0.1 " + tablePayPort + " 9999 12", "TABLEPAY"));
        }

        [Fact]
        public void Ingenico021_PaymentResultIsPostedToThePos()
        {
            Launch("Ingenico_ict250_TablePay");
            var psi = new ProcessStartInfo("mono", "patterminal.exe 127.0.0.1 " + tablePayPort + " tls pay 11 3001 300") { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory };
            using (var p = Process.Start(psi))
                Assert.Contains("PAY approved 4250 tip 300", p.StandardOutput.ReadToEnd());
            // Posting to the POS can lag behind the terminal's reply, so the balance is polled for
            // up to 10 seconds; check 3002 keeping 1800 shows that only the paid check changed.
            Assert.True(ServiceFixture.WaitFor(() => pos.Checks.Single(c => c.Number == "3001").Balance == 0, 10000));
            Assert.Equal(1800, pos.Checks.Single(c => c.Number == "3002").Balance);
        }

        [Fact]
        public void Fendazo025_ApplyPaymentIsPostedToThePos()
        {
            Launch("Fendazo5000");
            terminal = new Launched("move5000terminal.exe", terminalPort.ToString(), terminalPort);
            string reply = terminal.Command("local " + tablePayPort + " pay 12 23-3004", "TABLEPAY");
            Assert.Contains("Payment Posted to POS", reply);
            Assert.Equal(0, pos.Checks.Single(c => c.Number == "3004").Balance);
        }

        public void Dispose()
        {
            if (terminal != null) terminal.Dispose();
            // Every mono process hosting this test's processor is killed and awaited before the
            // row is deleted and the platforms reloaded, so the next test can launch its own.
            foreach (Process p in GlobalParams.MonoHostedProcesses(fileName)) using (p) { p.Kill(); p.WaitForExit(5000); }
            DBServer.ExecuteNonQuery("DELETE FROM [tblPlatform] WHERE [platform_code]='TABLEPAY'");
            PAYLinqSvc.LoadPlatforms();
            GlobalParams.TABLEPAYSetup = savedSetup;
            pos.Dispose();
        }
    }
}

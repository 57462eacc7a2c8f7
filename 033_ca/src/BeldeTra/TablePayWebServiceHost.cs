/*
 * Self-hosts a WCF web service of type CalmevikTablePayHost on localhost at the platform's
 * table-pay port, keeping the host in a static field so a later shutdown call can stop it.
 */
using ca.renvolia.SynoRex;
using System;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.ServiceModel.Web;

namespace BeldeTra
{
    class TablePayWebServiceHost
    {

        public static WebServiceHost TabPayHost;

        public static void Listen4TerminalReq(RenvoliaPlatform objPlatform)
        {

            Uri tablePayHostUrl = new Uri("http://localhost:" + objPlatform.TablePayPort.ToString() + "/");
            TabPayHost = new WebServiceHost(typeof(CalmevikTablePayHost), new Uri[] { tablePayHostUrl });

            try
            {
                TabPayHost.Open();
                Logger.WriteDebugLog("Table pay server host port opened");

            }
            catch (Exception ex)
            {

                Logger.WriteDebugLog(ex.ToString());
                // If opening fails, the error is logged and the host is closed and aborted rather
                // than left half-open.
                ShutdownTabSvrHost();
            }

        }


        public static void ShutdownTabSvrHost()
        {

            try
            {
                if (TabPayHost != null)
                {
                    // Close is tried first for a graceful stop, then Abort forces teardown; any
                    // exception from either is swallowed.
                    TabPayHost.Close();
                    TabPayHost.Abort();
                }
            }
            catch { }


        }


        static void selfHost_UnknownMessageReceived(object sender, UnknownMessageReceivedEventArgs e)
        {
            Logger.WriteDebugLog("Unknown client message: " + e.Message);

        }
    }


}

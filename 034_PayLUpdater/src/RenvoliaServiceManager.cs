using System;
using System.IO;
using System.Diagnostics;
using System.Collections.Generic;
using System.Reflection;
using System.ServiceProcess;
using System.Linq;
using System.Threading;

namespace PayLUpdater
{
    /// <summary>
    /// Stops and starts the service named by IxtaLinInfo.RenvoliaServiceName. Each call opens its
    /// own ServiceController and releases it in the finally block.
    /// </summary>
    class RenvoliaServiceManager
    {
        /// <summary>
        /// This is the shared limit for every WaitForStatus call, five minutes.
        /// </summary>
        internal static TimeSpan _serviceControlActionTimeout = new TimeSpan(0, 5, 0);
        /// <summary>
        /// Returns true when Start was issued or the service was already Running or StartPending.
        /// Returns false if waiting for Stopped times out or any exception is thrown, and that
        /// exception is logged.
        /// </summary>
        internal bool StartService()
        {
            ServiceController svcController = null;
            bool success = true;
            try
            {
                svcController = new ServiceController(IxtaLinInfo.RenvoliaServiceName);
                svcController.Refresh();

                // Wait for a PENDING state to conclude.
                if (svcController.Status != ServiceControllerStatus.Stopped && svcController.Status != ServiceControllerStatus.Running && svcController.Status != ServiceControllerStatus.StartPending)
                {
                    //  Wait if the service is still running...
                    try
                    {
                        // A pending state has to settle first, because Start only succeeds from
                        // Stopped. Running and StartPending are not waited out here.
                        svcController.WaitForStatus(ServiceControllerStatus.Stopped, _serviceControlActionTimeout);
                    }
                    catch (System.ServiceProcess.TimeoutException)
                    {
                        //  Timeout waiting for service to STOP!
                        Logger.WriteUpdateLog("StartService: Timeout reached waiting for service to reach STOPPED state");
                        success = false;
                        return success;
                    }
                }

                // STATUS - STOPPED || PAUSED
                if (svcController.Status != ServiceControllerStatus.Running && svcController.Status != ServiceControllerStatus.StartPending)
                {
                    // Skipped for Running and StartPending, so a second Start request is never
                    // sent.
                    svcController.Start();
                }
                Logger.WriteUpdateLog("StartService: Renvolia Service STARTED via Updater");
                return success;
            }
            catch (Exception ex)
            {
                success = false;
                Logger.WriteLog(ex);
                return success;
            }
            finally
            {
                if (svcController != null)
                {
                    svcController.Close();
                    svcController.Dispose();
                }
            }
        }

        /// <summary>
        /// Returns true only if no beldetra process is left after up to 60 seconds of polling. A
        /// failed graceful stop is only logged, and the method carries on to the kill step.
        /// </summary>
        internal bool StopService()
        {
            ServiceController svcController = null;
            bool success = true;
            try
            {
                 svcController = new ServiceController(IxtaLinInfo.RenvoliaServiceName);
                 svcController.Refresh();

                if (svcController.Status.Equals(ServiceControllerStatus.Running))
                {
                    // Stop is requested only from Running. From any other state the method just
                    // waits for Stopped.
                    svcController.Stop();
                }

                try
                {
                    // Any failure here, not just a timeout, is caught. Control then falls through
                    // to killing the processes.
                    svcController.WaitForStatus(ServiceControllerStatus.Stopped, _serviceControlActionTimeout);
                }
                catch
                {
                    Logger.WriteUpdateLog("StopService: Timeout waiting for service to stop gracefully, proceeding to kill service process");
                }

                //  ensure beldetra.exe process is stopped!
                string instanceInstallPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string serviceExeName = "beldetra.exe";
                // We can't just check file system to verify beldetra.exe isn't in use because
                // stopping of beldetra.exe is asynchronous, so file locks in the OS may still
                // remain for some time after the process ends.  Poll for up to (60) seconds after
                // killing process to give OS time to release file locks.
                //
                if (IsServiceRunning())
                {
                    //  get a list of beldetra.exe processes running under our install
                    List<Process> lpsvc = new List<Process>(Process.GetProcessesByName(Path.GetFileNameWithoutExtension(serviceExeName)));
                    List<Process> lp = new List<Process>();
                    foreach (Process p in lpsvc)
                    {
                        try
                        {
                            // Only executables under this updater's folder are picked. Processes
                            // whose MainModule can't be read are left out.
                            if (p.MainModule.FileName.StartsWith(instanceInstallPath, StringComparison.InvariantCultureIgnoreCase))
                            {
                                lp.Add(p);
                            }
                        }
                        catch
                        {
                            //p.MainModule probably gave us an 'Access is Denied' exception in this case
                        }
                    }
                    lpsvc.Clear();

                    // kill them!
                    try
                    {
                        // The first failed Kill leaves the loop, so later processes aren't killed
                        // in this pass. The polling below still decides the result.
                        foreach (Process p in lp)
                        {
                            p.Kill();
                            Logger.WriteUpdateLog(string.Format("StopService: Process {0} killed", p.ProcessName));
                        }
                    }
                    catch (Exception ex)
                    {
                        success = false;
                        Logger.WriteUpdateLog("StopService: Exception killing process " + ex.ToString());
                    }

                    lp.Clear();
                }

                // give process time to end and release file system handles
                DateTime waitUntil = DateTime.Now.AddSeconds(60.0);
                // Checks every 500 ms until the 60-second deadline, which is about 120 checks at
                // most.
                while ((IsServiceRunning()) && (DateTime.Now < waitUntil))
                {
                    //  give process chance to die
                    System.Threading.Thread.Sleep(500);
                }   // while service processes running

                // no more processes... 
                if (!IsServiceRunning())
                {
                    // This replaces any earlier false from a failed Kill. The result depends only
                    // on whether processes remain.
                    success = true;
                    Logger.WriteUpdateLog("StopService: Renvolia Service successfully STOPPED via Updater");
                }
                else
                {
                    success = false;
                    Logger.WriteUpdateLog("StopService: Unable to stop Renvolia Service process");
                }

                return success;
            }
            catch (Exception ex)
            {
                Logger.WriteLog(ex);
                return false;
            }
            finally
            {
                if (svcController != null)
                {
                    svcController.Close();
                    svcController.Dispose();
                }
            }
        }

        /// <summary>
        /// True if any beldetra process under this install exists. Processes whose path can't be
        /// read are counted as running.
        /// </summary>
        private bool IsServiceRunning()
        {
            // SERVICE
            string instanceInstallPath = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            foreach (Process p in Process.GetProcessesByName(Path.GetFileNameWithoutExtension("beldetra.exe")))
            {
                try
                {
                    if (p.MainModule.FileName.StartsWith(instanceInstallPath, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return true;
                    }
                }
                catch
                {
                    return true;
                }
            }
            return false;
        }
    }
}

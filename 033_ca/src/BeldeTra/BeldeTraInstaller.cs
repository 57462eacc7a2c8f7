/*
 * Registers a Windows service with the installer framework and cleans up after it on removal. The
 * constructor sets the service to run as LocalSystem with automatic start, takes its name and
 * description from APPConnstant, and loads install settings from an AppConfig.mireno file. On
 * uninstall, OnBeforeUninstall stops the running service, Uninstall removes it and then stops the
 * local database when one is used, and OnAfterUninstall removes the firewall rules. Each cleanup
 * step catches and logs its own exceptions, so a failing step does not stop the later ones.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Reflection;
using System.Net.NetworkInformation;
using System.ComponentModel;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceProcess;
using System.Configuration.Install;
using System.Diagnostics;

using PayLTool;

namespace BeldeTra
{
    /// <summary>
    /// RunInstaller(true) lets InstallUtil and setup custom actions find and run this installer.
    /// </summary>
    [RunInstaller(true)]
    public class BeldeTraInstaller : System.Configuration.Install.Installer
    {
        /// <summary>
        /// Both child installers are created in InitializeComponent and added to Installers, so the
        /// base class runs them during install and uninstall.
        /// </summary>
        private ServiceProcessInstaller PserviceProcessInstaller;
        private ServiceInstaller PserviceInstaller;

        #region Component Designer generated code

        private System.ComponentModel.IContainer components = null;

		public BeldeTraInstaller()
        {
            InitializeComponent();

            // This runs after InitializeComponent, so these values are the ones that take effect;
            // null credentials go with the LocalSystem account.
            this.PserviceProcessInstaller.Account  = ServiceAccount.LocalSystem;
            this.PserviceProcessInstaller.Username = null;
            this.PserviceProcessInstaller.Password = null;

            string strTempInstallFile;
            // Settings are read from AppConfig.mireno beside the assembly first, and from the temp
            // folder only if it is not there. If neither file exists, nothing is read.
            strTempInstallFile = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "AppConfig.mireno");
            if (File.Exists(strTempInstallFile))
                GlobalParams.ReadGlobalInstallParam("");
            else
            {
                strTempInstallFile = Path.Combine(Path.GetTempPath(), "AppConfig.mireno");
                if (File.Exists(strTempInstallFile))
                    GlobalParams.ReadGlobalInstallParam(Path.GetTempPath());
            }

            // This ServiceName replaces the designer default set in InitializeComponent.
            // StopPAYLinqService looks the service up by the same constant, so both must agree.
            this.PserviceInstaller.StartType          = ServiceStartMode.Automatic;
            this.PserviceInstaller.ServiceName        = APPConnstant.SERVICE_NAME;
            this.PserviceInstaller.DisplayName        = APPConnstant.SERVICE_DISPLAY_DESC;
            this.PserviceInstaller.Description        = APPConnstant.SERVICE_DISPLAY_DESC;
        }

        //install
        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);
        }

        //commit
        public override void Commit(IDictionary savedState)
        {
            base.Commit(savedState);
        }

        //rollback
        public override void Rollback(IDictionary savedState)
        {
            base.Rollback(savedState);
        }

        protected override void OnAfterUninstall(System.Collections.IDictionary savedState)
        {
            RemoveServiceControl();
            RemoveFirewallException();
            base.OnAfterUninstall(savedState); 
        }

        protected override void OnBeforeUninstall(System.Collections.IDictionary savedState)
        {
            // The service is stopped before base.Uninstall deletes its registration, so a running
            // process is not left behind.
            StopPAYLinqService();
            base.OnBeforeUninstall(savedState);
        }

        public override void Uninstall(System.Collections.IDictionary savedState)
        {            
            base.Uninstall(savedState);

            // This runs after the service entry is gone. A database error is only logged, so the
            // uninstall still completes.
            if (APPConnstant.UseSqlLocalDB == true)
            {
                try
                {
                    DBGateway dbGateWay = new DBGateway();
                    dbGateWay.StopDBService(true);
                }
                catch (Exception ex)
                {
                    Logger.WriteErrorLog("BeldeTraInstaller.Uninstall: Exception shutting down Database " + ex.ToString());
                }
                finally
                { }
            }
        }

        /// <summary>
        /// The service is stopped only when its status is Running; a stopped or pending service is
        /// left alone. If the service does not exist, reading Status throws, and the general catch
        /// logs it.
        /// </summary>
        private void StopPAYLinqService()
        {
            try
            {
                using (ServiceController sController = new ServiceController(APPConnstant.SERVICE_NAME))
                {
                    if (sController.Status.Equals(ServiceControllerStatus.Running) == true)
                    {
                        sController.Stop();
                        // This waits at most 120 seconds. If the service is not stopped by then, a
                        // TimeoutException is raised and caught by the first handler.
                        sController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(120));
                    }
                }
            }
            catch (System.ServiceProcess.TimeoutException ex)
            {
                Logger.WriteErrorLog("Timeout attempting to stopping service (120 seconds): " + ex.ToString());
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog("Exception stopping service: " + ex.ToString());
            }
        }

        /// <summary>
        /// Any failure while updating the firewall rules is logged rather than rethrown, so
        /// OnAfterUninstall still reaches its base call.
        /// </summary>
        private void RemoveFirewallException()
        {
            try
            {
                BeldeTra.PAYLinqSvc.UpdateFirewallRules(true);
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog("Exception while removing firewall rules => " + ex.ToString());
            }
        }

        private void RemoveServiceControl()
        {
            try
            {
                ProcessStartInfo psi = new ProcessStartInfo();
                psi.Arguments = String.Concat("Delete ", this.PserviceInstaller.ServiceName);
                psi.FileName = "sc";
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog("Exception while removing Service entry => " + ex.ToString());
            }
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The components container is disposed only on an explicit Dispose call, not during
            // finalization.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.PserviceProcessInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            this.PserviceInstaller = new System.ServiceProcess.ServiceInstaller();
            // 
            // PserviceProcessInstaller
            // 
            this.PserviceProcessInstaller.Account = ServiceAccount.LocalSystem;
            this.PserviceProcessInstaller.Password = null;
            this.PserviceProcessInstaller.Username = null;
            // 
            // PserviceInstaller
            // 
            this.PserviceInstaller.ServiceName = "Renvolia";
            this.PserviceInstaller.StartType = ServiceStartMode.Automatic;
            // 
            // BeldeTraInstaller
            // 
            this.Installers.AddRange(new System.Configuration.Install.Installer[] {this.PserviceProcessInstaller, this.PserviceInstaller});
        }
        #endregion
    }
}

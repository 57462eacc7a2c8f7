using IxtaLin;
using IxtaLin.ca.renvolia;
using ca.renvolia.UI.RuntimeConfigurationConsole;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Security.AccessControl;
using System.Text;
using System.Threading;
using System.Timers;
using System.Windows.Forms;

namespace ca.renvolia.UI.DorneMex
{
    public class DorneMexForm : Form
    {
        internal const string __ASSISTANTMODULE_EXE_BATCHTOTALS = "RuntimeConfigAssistant.exe";
        internal const string __ASSISTANTFEATURE_CLOSEBATCH = "/closebatch /reg={0}";
        internal const string __ASSISTANTFEATURE_AUTOCLOSEBATCH = "/autoclosebatch /reg={0}";
        internal const string __ASSISTANTFEATURE_SETMANUALCARDENTRY = "/setmanualcardentry={0}";
        internal const string __ASSISTANTFEATURE_SETMANUALCARDENTRYREGID = "/setmanualcardentryregid={0}";
        internal const string __ASSISTANTFEATURE_SETONLINE = "/setonline={0}";
        internal const string __ASSISTANTFEATURE_REPRINTTRANSACTION = "/reprinttrans /reg={0}";

        #region Public Members
        public string AppPath
        {
            get { return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location); }
        }
        #endregion

        #region Private Members
        private bool _isCommandLineMode = false;
        private bool _allowFormClose = false;
        private ProcessorRuntimeConfiguration _currentRuntimeConfiguration = new ProcessorRuntimeConfiguration();
        private bool _gettingRuntimeConfig = false;
        private ca.renvolia.UI.RuntimeConfigurationConsole.QuanedorProcessorOptionsForm _quanedorProcessorOptions = new ca.renvolia.UI.RuntimeConfigurationConsole.QuanedorProcessorOptionsForm();
        private string _renvoliaIpAddress = "127.0.0.1";
        private int _renvoliaPort = 32000;
        private PendingGiftCardPurchaseForm _pendingGiftCardStatusForm = new PendingGiftCardPurchaseForm();
        private PendingGiftCardRedemptionForm _pendingGiftCardRedemptionStatusForm = new PendingGiftCardRedemptionForm();
        private bool _isServerInstall = true;
        private bool _suspendEvents = false;
        #endregion

        #region Constructors
        public DorneMexForm(string[] args)
        {
            if (DesignMode || LicenseManager.UsageMode == LicenseUsageMode.Designtime)
            {
                return;
            }

            if (args.Length > 0)
            {
                Visible = false;
                ProcessCommandLineCommands(args);
                Environment.Exit(0);
            }

            if (Process.GetProcessesByName("RuntimeConfigurationConsole").Length > 1)
            {
                MessageBox.Show("Runtime Configuration Console is already running");
                Environment.Exit(-1);
                return;
            }

            ConfigureQuanedorProcessorForm();

            InitializeComponent();
            SubscribeEvents();
        }

        ~DorneMexForm()
        {
            _pendingGiftCardStatusForm.Dispose();
            _pendingGiftCardStatusForm = null;
            _quanedorProcessorOptions.Owner = null;
            _quanedorProcessorOptions.SetCardEntryOptions -= UpdateCardEntryOptions;
            _quanedorProcessorOptions.SetOfflineStatus -= UpdateOnlineStatus;
            _quanedorProcessorOptions.SetRefundAuthorizationCode -= SetRefundAuthorizationCode;
            
        }
        #endregion

        #region Helper Methods
        private void ControlConsoleForm_Resize(object sender, EventArgs e)
        {
            if(FormWindowState.Minimized == this.WindowState)
            {
                ShowInTaskbar = false;
                Hide();
            }
        }
        private void notifyIcon_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                ShowControlConsole();
            }
        }
        #endregion

        #region Public Methods
        internal void PendingGiftCardStatusForm_ModifyGiftCard(GiftCard card)
        {
            GiftCardServices.QueueGiftCardModifyPurchase(card.CardNumber, card.Amount);
        }
        internal void PendingGiftCardStatusForm_RemoveGiftCardFromPurchase(GiftCard card)
        {
            GiftCardServices.QueuePurchaseRemoveGiftCard(card.CardNumber, (double)card.Amount);
        }
        internal void CancelGiftCardPurchase()
        {
            if(DialogResult.Yes == MessageBox.Show("Are you sure you want to cancel this Gift Card purhcase?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
            {
                try
                {
                    GiftCardServices.QueueCancelGiftCardPurchase();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }
        internal void CancelGiftCardRedemption()
        {
            if (DialogResult.Yes == MessageBox.Show("Are you sure you want to cancel this Gift Card redemption?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
            {
                try
                {
                    GiftCardServices.QueueCancelGiftCardRedemption();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }
        internal void CloseRuntimeConfiguration()
        {
            if (DialogResult.No == MessageBox.Show(__StandardMessages.RCC_0110, __StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
            {
                return;
            }

            _allowFormClose = true;
            Close();
        }
        internal void ConfigureConsole(string[] args)
        {
            foreach(string arg in args)
            {
                switch(arg.ToLower().Trim(new char[] {'/'}))
                {
                    case "onlineoptions":
                        _quanedorProcessorOptions.ShowOnlineOptions = true;
                        break;
                }
            }
        }

        internal void ConfigureQuanedorProcessorForm()
        {
            _quanedorProcessorOptions.Owner = this;
            _quanedorProcessorOptions.SetCardEntryOptions += UpdateCardEntryOptions;
            _quanedorProcessorOptions.SetOfflineStatus += UpdateOnlineStatus;
            _quanedorProcessorOptions.SetOfflineTipAmount += SetTipAmountForNextTransaction;
            _quanedorProcessorOptions.SetRefundAuthorizationCode += SetRefundAuthorizationCode;
        }
        internal void ExecuteCommand(string targetExec)
        {
            ExecuteCommand(targetExec, string.Empty);
        }

        internal void ExecuteCommand(string targetExec, string arguments)
        {
            try
            {
                Process proc = new Process();
                proc.StartInfo.FileName = Path.Combine(AppPath, targetExec);
                proc.StartInfo.WorkingDirectory = AppPath;
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                if(!string.IsNullOrWhiteSpace(arguments))
                {
                    proc.StartInfo.Arguments = arguments;
                }
                proc.Start();
            }  
            catch(Exception ex)
            {
            }
        }

        internal void GetCurrentRuntimeStatus()
        {
            try
            {
                ProcessorRuntimeConfigurationUpdate config = new ProcessorRuntimeConfigurationUpdate();
                config.SetGetConfiguration(true);

                System.Threading.Thread.Sleep(500);
                object result = SendRequestToRenvoliaService(config, true);
                if (null != result && result is ProcessorRuntimeConfiguration)
                {
                    _suspendEvents = true;
                    _currentRuntimeConfiguration = (ProcessorRuntimeConfiguration)result;
                    if (groupBox_GiftCards != null)
                    {
                        groupBox_QuanedorProcessorOptions.Visible = _currentRuntimeConfiguration.EnableQuanedorProcessorOptions;
                        groupBox_GiftCards.Visible = _currentRuntimeConfiguration.EnableGiftCardOptions;
                    }
                    _quanedorProcessorOptions.CurrentRuntimeConfiguration = _currentRuntimeConfiguration;
                    _suspendEvents = false;
                }
            }
            catch(Exception ex)
            {
            }
        }
        internal void GiftCardPurchase()
        {
            GiftCardServices.QueueGiftCardPurchase();
        }
        internal void GiftCardRedeem()
        {
            GiftCardServices.QueueGiftCardRedeem();
        }
        internal void LoadConfiguration()
        {
        }
        internal void MoveAccessoryWindows()
        {
            Form tempForm = null;
            if (_pendingGiftCardStatusForm.Visible)
            {
                tempForm = _pendingGiftCardStatusForm;
            }
            if (_pendingGiftCardRedemptionStatusForm.Visible)
            {
                tempForm = _pendingGiftCardRedemptionStatusForm;
            }

            if (tempForm != null)
            {
                tempForm.Location = new Point(this.Location.X + this.Width, this.Location.Y);
            }
        }
        protected override void OnClosing(CancelEventArgs e)
        {
            if(!_allowFormClose)
            {
                e.Cancel = true;
                this.WindowState = FormWindowState.Minimized;
            }
            base.OnClosing(e);
        }
        internal void Print(string text)
        {
            if (string.IsNullOrWhiteSpace(text))
            {
                return;
            }

            byte[] test = { 30, 29 };

            string[] receiptLines = text.Split(new[] {System.Text.Encoding.ASCII.GetString(test)}, StringSplitOptions.None);

            var printDoc = new System.Drawing.Printing.PrintDocument();

            printDoc.PrintPage += (sender1, e1) =>
            {

                Single yPosition = 0;

                SizeF testLines;
                using (Font measureFont = new Font("Arial", 9))
                {
                    testLines = e1.Graphics.MeasureString("jEst", measureFont);
                }
                using (Font lineFont = new Font("Consolas", 9))
                using (SolidBrush lineBrush = new SolidBrush(Color.Black))
                foreach (var receiptLine in receiptLines)
                {
                    if (!string.IsNullOrWhiteSpace(receiptLine))
                    {
                        e1.Graphics.DrawString(receiptLine,
                    lineFont, lineBrush,
                    new RectangleF(0,
                    yPosition,
                    printDoc.DefaultPageSettings.PrintableArea.Width,
                    printDoc.DefaultPageSettings.PrintableArea.Height)

                );

                        yPosition = yPosition + testLines.Height;
                    }
                }
            };

            try
            {
                printDoc.Print();
            }
            finally
            {
                printDoc.Dispose();
            }
        }
        internal void ProcessCommandLineCommands(string[] commands)
        {
            _isCommandLineMode = true;
            foreach(string arg in commands)
            {

                if(string.IsNullOrWhiteSpace(arg))
                {
                    continue;
                }

                string[] argValue = arg.Split(new string[] { "=" }, StringSplitOptions.RemoveEmptyEntries);
                if(argValue.Length == 0)
                {
                    continue;
                }

                switch (argValue[0].ToLower())
                {
                    case "/?":
                        ShowCommandLineHelp();
                        break;
                    case "/closebatch":
                        TerminalCloseBatch();
                        break;
                    case "/autoclosebatch":
                        AutoCloseBatch(true);
                        break;
                    case "/reprintlasttrans":
                        ReprintLastTransaction();
                        break;
                    case "/setonline":
                        if(argValue.Length == 2)
                        {
                            string tempvalue = argValue[1].ToLower();
                            switch (tempvalue)
                            {
                                case "true":
                                case "1":
                                    UpdateOnlineStatus(true, string.Empty);
                                    break;
                                case "false":
                                case "0":
                                    UpdateOnlineStatus(false, string.Empty);
                                    break;
                            }
                        }
                        break;
                    case "/setmanualcardentry":
                            UpdateCardEntryOptions();
                        break;
                    case "/refundauthcode":
                        if (argValue.Length == 2)
                        {
                            SetRefundAuthorizationCode(argValue[1].ToLower());
                        }
                        break;
                    case "/purchasegiftcard":
                        GiftCardServices.QueueGiftCardPurchase();
                        break;
                    case "/cancelpurchasegiftcard":
                        GiftCardServices.QueueCancelGiftCardPurchase();
                        break;
                    case "/redeemgiftcard":
                        GiftCardServices.QueueGiftCardRedeem();
                        break;
                    case "/cancelredeemgiftcard":
                        GiftCardServices.QueueCancelGiftCardRedemption();
                        break;
                    case "/pendingtransactions":
                        GiftCardServices.ShowPendingTransactions(null);
                        break;
                    case "/cardoptions":
                        GiftCardServices.ShowQueueOptions(null);
                        break;
                    case "/balanceinquiry":
                        GiftCardServices.ShowQueryCardBalance(null);
                        break;
                    case "/validatelasttransaction":
                        frmValidateLastTrans.ValidateLastTransaction(null);
                        break;
                    case "/vipaddreward":
                        GiftCardServices.VIPAddReward();
                        break;
                    case "/vipsubtractreward":
                        GiftCardServices.VIPSubtractReward();
                        break;
                }
            }
        }
        internal void ReprintLastTransaction()
        {
            ReprintLastTransaction(false);
        }
        internal void ReprintLastTransaction(bool skipPrompt)
        {
            if(!_isCommandLineMode)
            {
                if (textBox_RegisterId.Visible && string.IsNullOrWhiteSpace(textBox_RegisterId.Text))
                {
                    MessageBox.Show("Please enter a Register ID to print last transaction");
                    return;
                }

                if (!skipPrompt && DialogResult.No == MessageBox.Show(__StandardMessages.RCC_0100, __StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
                {
                    return;
                }
            }

            ProcessorRuntimeConfigurationUpdate config = new ProcessorRuntimeConfigurationUpdate();

            if(textBox_RegisterId != null && textBox_RegisterId.Visible)
            {
                config.SetGetLastReceiptForRegisterId(textBox_RegisterId.Text);
            }
            else
            {
                config.SetGetLastReceiptForRegisterId();
            }

            object response = SendRequestToRenvoliaService(config, true);

            if(response is string)
            {
                try
                {
                    if(((string)response).StartsWith("Error", StringComparison.InvariantCultureIgnoreCase))
                    {
                        if(!_isCommandLineMode)
                        {
                            MessageBox.Show((string)response);
                        }
                        return;
                    }

                    byte[] test = { 30, 29 };
                    string[] responseLines = ((string)response).Split(new[] { System.Text.Encoding.ASCII.GetString(test) }, StringSplitOptions.None);

                    for(int i = 0; i<responseLines.Length; i++)
                    {
                        responseLines[i] = responseLines[i].Length >= 6 ? responseLines[i].Substring(6) : string.Empty;
                    }
                    Print(string.Join(System.Text.Encoding.ASCII.GetString(test), responseLines ));

                }
                catch(Exception e)
                {
                    MessageBox.Show("Could not print last receipt.  Please ensure last transaction is valid.");
                }
            }
        }
        internal object SendRequestToRenvoliaService(ProcessorRuntimeConfigurationUpdate update, bool getResponse)
        {
            object returnValue = true;
            Cursor = Cursors.WaitCursor;
            try
            {
                object response = CommunicationController.SendConfigurationUpdate(update, getResponse);

                //Get the update after this update was completed
                if(!this._gettingRuntimeConfig && !update.HasGetConfiguration)
                {
                    this._gettingRuntimeConfig = true;
                    GetCurrentRuntimeStatus();
                    this._gettingRuntimeConfig = false;
                }
                returnValue = response;
            }
            catch(System.Net.Sockets.SocketException e)
            {
                MessageBox.Show("Request could not be completed as we cannot contact Renvolia Service.  Please ensure Service is running");
                returnValue = false;
            }
            catch (Exception e)
            {
                returnValue = false;
            }
            Cursor = Cursors.Default;
            return returnValue;
        }
        internal void SetTipAmountForNextTransaction()
        {
            SetTipAmountForNextTransaction(textBox_TipAmount.Text);
        }
        internal void SetTipAmountForNextTransaction(string tipAmount)
        {
            if(string.IsNullOrWhiteSpace(tipAmount))
            {
                if(!_isCommandLineMode)
                {
                    MessageBox.Show(__StandardMessages.RCC_0130);
                }
                return;
            }

            decimal tipInputValue = 0;
            try
            {
                tipInputValue = decimal.Parse(tipAmount);
            }
            catch(Exception e)
            {
                MessageBox.Show(string.Format("Tip Amount {0} is not valid.  Please enter a valid tip amount", tipAmount));
                return;
            }

            if (!_isCommandLineMode && DialogResult.No == MessageBox.Show(string.Format(__StandardMessages.RCC_0131, tipInputValue.ToString("N2")), __StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
            {
                return;
            }

            ProcessorRuntimeConfigurationUpdate update = new ProcessorRuntimeConfigurationUpdate();
            update.SetTipAmount(tipInputValue);
            object response = RuntimeConfigurationController.SendRequestToRenvoliaService(update, true);
            if (!_isCommandLineMode)
            {
                if (response is bool && ((bool)response))
                {
                    MessageBox.Show(string.Format(__StandardMessages.RCC_0132, tipInputValue.ToString("N2")));
                    textBox_TipAmount.Text = string.Empty;
                }
                else if(response is string)
                {
                    MessageBox.Show((string)response);
                    textBox_TipAmount.Text = string.Empty;
                }
            }
        }
        internal void SetRefundAuthorizationCode(string authCode)
        {
            if(string.IsNullOrWhiteSpace(authCode))
            {
                if(!_isCommandLineMode)
                {
                    MessageBox.Show(__StandardMessages.RCC_0120);
                }
                return;
            }

            if (!_isCommandLineMode && DialogResult.No == MessageBox.Show(string.Format(__StandardMessages.RCC_0121, authCode), __StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
            {
                return;
            }

            ProcessorRuntimeConfigurationUpdate update = new ProcessorRuntimeConfigurationUpdate();
            update.SetRefundAuthorizationCode(authCode);
            object response = SendRequestToRenvoliaService(update, true);
            if(!_isCommandLineMode)
            {
                if(response is bool && ((bool)response))
                {
                    MessageBox.Show(string.Format(__StandardMessages.RCC_0122, authCode));
                }
                else if (response is string)
                {
                    MessageBox.Show((string)response);
                }
            }
        }
        internal void ShowCommandLineHelp()
        {
            if(_isCommandLineMode)
            {
                MessageBox.Show(ca.renvolia.UI.RuntimeConfigurationConsole.Properties.Resources.CONSOLEHELP);
            }
        }
        internal void ShowControlConsole()
        {
            WindowState = FormWindowState.Normal;
            this.ShowInTaskbar = true;
            Show();
        }
        internal void ShowQuanedorProcessorOptions()
        {
            _quanedorProcessorOptions.ShowDialog();
        }
        internal void SubscribeEvents()
        {
            this.Resize += new EventHandler(ControlConsoleForm_Resize);
            this.VisibleChanged += new EventHandler(delegate(object sender, EventArgs e)
                {
                    if(this.Visible)
                    {
                        GetCurrentRuntimeStatus();
                    }
                });

            this.Move += new EventHandler(delegate(object sender, EventArgs e)
                {
                    MoveAccessoryWindows();
                });

            button_Cancel.Click += new EventHandler(delegate(object sender, EventArgs e){ this.Close();});

            button_CloseBatchAll.Click += new EventHandler(delegate(object sender, EventArgs e) { TerminalCloseBatch(false); });

            button_GetBatchTotals.Click += new EventHandler(delegate(object sender, EventArgs e) { TerminalGetBatchTotals(); });
            button_GiftCards.Click += new EventHandler(delegate(object sender, EventArgs e) { GiftCardServices.ShowQueueOptions(null); });

            button_ReprintLastTransaction.Click += new EventHandler(delegate(object sender, EventArgs e) { ReprintLastTransaction(); });

            button_SetTipAmount.Click += new EventHandler(delegate(object sender, EventArgs e) { SetTipAmountForNextTransaction(); });

            button_QuanedorProcessorOptions.Click += new EventHandler(delegate(object sender, EventArgs e) { ShowQuanedorProcessorOptions(); });

            button_TerminalCloseBatch.Click += new EventHandler(delegate(object sender, EventArgs e) { TerminalCloseBatch(); });
            button_UpdateCardEntryOptions.Click += new EventHandler(delegate(object sender, EventArgs e) { UpdateCardEntryOptions(); });
            button_ValidateLastTransaction.Click += new EventHandler(delegate(object sender, EventArgs e) { ValidateLastTransaction(); });
            notifyIcon.MouseUp += new System.Windows.Forms.MouseEventHandler(this.notifyIcon_MouseUp);

            toolStripMenuItem_Configure.Click += new EventHandler(delegate(object sender, EventArgs e) { ShowControlConsole(); });
            toolStripMenuItem_Exit.Click += new EventHandler(delegate(object sender, EventArgs e) { CloseRuntimeConfiguration(); });

            button_auto_close.Click += new EventHandler(delegate (object sender, EventArgs e) { AutoCloseBatch(); });
        }
        internal void TerminalCloseBatch()
        {
            TerminalCloseBatch(false);
        }

        internal void TerminalCloseBatch(bool closeAll)
        {
            object response = IxtaLin.TerminalServices.CloseBatch();

            if(null != response)
            {
                if(response is string)
                {
                    if (response.ToString().ToUpper().Equals("TRUE"))
                    {
                        MessageBox.Show("Batch close completed");
                    }
                    else if (response.ToString().ToUpper().Equals("FALSE"))
                    {
                        MessageBox.Show("Batch close not completed");
                    }
                    else
                    {
                        MessageBox.Show((string)response);
                    }
                }
                else if(response is bool)
                {
                    if ((bool)response)
                    {
                        MessageBox.Show("Batch close completed");
                    }
                    else
                    {
                        MessageBox.Show("Batch close not completed");
                    }
                }
            }
        }

        internal void AutoCloseBatch()
        {
            AutoCloseBatch(false);
        }

        internal void AutoCloseBatch(bool closeAll)
        {
            try
            {
                clsIxtaLin tempRenvolia = new clsIxtaLin(_renvoliaIpAddress, _renvoliaPort);
                this.Hide();
                tempRenvolia.CRDBAutoCloseCurrentBatch(closeAll);
                this.Show();
                if (tempRenvolia.TransRespCode == "0")
                {
                    MessageBox.Show("Batch close completed successfully" + Environment.NewLine + tempRenvolia.TransVerbiage);
                }
                else
                {
                    MessageBox.Show("Batch close failed" + Environment.NewLine + tempRenvolia.TransVerbiage);
                }
                
            }
            catch (Exception ex)
            {
            }
        }
        internal void TerminalGetBatchTotals()
        {
            ProcessorRuntimeConfigurationUpdate request = new ProcessorRuntimeConfigurationUpdate();
            request.SetGetTerminalIds(true);
            object response = SendRequestToRenvoliaService(request, true);
            string terminalIds = string.Empty;

            if(response is string && string.IsNullOrWhiteSpace((string)response))
            {
                MessageBox.Show("No Terminals found");
                return;
            }

            if(terminalIds.IndexOf(',') > 0 && _isCommandLineMode)
            {
                return;
            }

            if (terminalIds.IndexOf(',') > 0 && !_isCommandLineMode && DialogResult.No == MessageBox.Show(__StandardMessages.RCC_0101, __StandardMessages.RCC_0100_T, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1))
            {
                return;
            }

            if (response != null && response is string && !string.IsNullOrWhiteSpace((string)response) && ((string)response).IndexOf(',') > 0)
            {
                terminalIds = frmTerminalSelection.SelectTerminals(this, (string)response);
            }
            else
            {
                terminalIds = response as string ?? string.Empty;
            }

            foreach(string terminalId in terminalIds.Split(new String[] {","}, StringSplitOptions.RemoveEmptyEntries))
            {
                string request1Xml = string.Format("<TRANS><REQUEST_TYPE>00</REQUEST_TYPE><ACTION_TYPE>55</ACTION_TYPE><TERMINAL_NO>{0}</TERMINAL_NO></TRANS>", terminalId);
                ProcessorRuntimeConfigurationUpdate request1 = new ProcessorRuntimeConfigurationUpdate();
                request1.SetCustomTransactionCommand(request1Xml);

                object result = SendRequestToRenvoliaService(request1, true);
                if (result is string)
                {
                    try
                    {
                        if(((string)result).StartsWith("ERROR:") && !_isCommandLineMode)
                        {
                            MessageBox.Show(string.Format("An error occured retrieving Batch Totals for Terminal {0}\r\n\r\n{1}", terminalId, ((string)result).Substring(6)));
                        }
                        else if(((string)result).Contains("<CustomerReceipt>") && ((string)result).Contains("</CustomerReceipt>"))
                        {
                            string receipt = (string)result;

                            receipt = receipt.Substring(receipt.IndexOf("<CustomerReceipt>") + "<CustomerReceipt>".Length);
                            receipt = receipt.Substring(0, receipt.IndexOf("</CustomerReceipt>"));

                            if(!string.IsNullOrWhiteSpace(receipt))
                            {
                                Print(receipt);
                            }
                        }
                    }
                    catch(Exception ex)
                    {
                        if(!_isCommandLineMode)
                        {
                            MessageBox.Show(string.Format("An error was encountered preparing to print Batch Totals for Terminal {0}", terminalId));
                        }
                    }
                    if (!_isCommandLineMode)
                    {
                        MessageBox.Show(string.Format("Retrieve Batch Totals for Terminal {0} Completed", terminalId));
                    }
                }
                else
                {
                    if(!_isCommandLineMode)
                    {
                        MessageBox.Show(string.Format("Retrieve Batch Totals Failed for Terminal {0}", terminalId));
                    }
                }
            }
        }
        internal void UpdateCardEntryOptions()
        {
            if (_suspendEvents)
            {
                return;
            }
            if (!_isCommandLineMode)
            {
                string message = "Switch to MANUAL Card Entry for the next transaction?";

                if (DialogResult.No == MessageBox.Show(message, "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
                {
                    return;
                }
            }

            ProcessorRuntimeConfigurationUpdate config = new ProcessorRuntimeConfigurationUpdate();
            config.SetUseManualCardEntryMode(true);
            RuntimeConfigurationController.SendRequestToRenvoliaService(config);

            SendRequestToRenvoliaService(config, false);

            if(!_isCommandLineMode)
            {
                MessageBox.Show(__StandardMessages.RCC_0140);
            }
        }

        internal void UpdateOnlineStatus(string authorizationNumber)
        {
            UpdateOnlineStatus(null, authorizationNumber);
        }

        internal void UpdateOnlineStatus(bool? isOnline, string authorizationNumber)
        {
            //Offline Authorization Number should only be set when in offline mode.
            //Only set it if we don't have an offline authorization code, meaning we AREN'T in offline mode.
            //If we are in offline mode, set it to empty.
            bool goOffline = !_currentRuntimeConfiguration.UseOfflineMode;

            if (!_isCommandLineMode)
            {
                if(goOffline && string.IsNullOrWhiteSpace(authorizationNumber))
                {
                    MessageBox.Show("Offline Authorization Number is required to go OFFLINE");
                    return;
                }
                string message = !goOffline ? "Set Payment Processing to ONLINE?" : "Set Payment Processing to OFFLINE?";
                if (DialogResult.No == MessageBox.Show(message, "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
                {
                    return;
                }
            }

            ProcessorRuntimeConfigurationUpdate config = new ProcessorRuntimeConfigurationUpdate();
            if (isOnline.HasValue && isOnline.Value || !goOffline)
            {
                config.SetUseOfflineMode(false);
                config.SetOfflineAuthorizationNumber(string.Empty);
                if(!_isCommandLineMode)
                {
                    authorizationNumber = string.Empty;
                }
            }
            else
            {
                config.SetUseOfflineMode(true);
                config.SetOfflineAuthorizationNumber(authorizationNumber);
            }

            RuntimeConfigurationController.SendRequestToRenvoliaService(config);

            if(!_isCommandLineMode)
            {
                GetCurrentRuntimeStatus();
            }
        }

        internal void ValidateLastTransaction()
        {
            Cursor = Cursors.WaitCursor;
            frmValidateLastTrans.ValidateLastTransaction(this);
            Cursor = Cursors.Default;
        }

        internal void ViewPendingTransactions()
        {
            GiftCardServices.ShowPendingTransactions(this);
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DorneMexForm));
            this.button_Cancel = new System.Windows.Forms.Button();
            this.notifyIcon = new System.Windows.Forms.NotifyIcon(this.components);
            this.contextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolStripMenuItem_Configure = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.toolStripMenuItem_Exit = new System.Windows.Forms.ToolStripMenuItem();
            this.panel1 = new System.Windows.Forms.Panel();
            this.button_Configure = new System.Windows.Forms.Button();
            this.panel_Container = new System.Windows.Forms.Panel();
            this.panel_Options = new System.Windows.Forms.Panel();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.button_ValidateLastTransaction = new System.Windows.Forms.Button();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.groupBox_ReprintTransaction = new System.Windows.Forms.GroupBox();
            this.button_ReprintLastTransaction = new System.Windows.Forms.Button();
            this.textBox_RegisterId = new System.Windows.Forms.TextBox();
            this.groupBox_CloseBatch = new System.Windows.Forms.GroupBox();
            this.button_GetBatchTotals = new System.Windows.Forms.Button();
            this.panel2 = new System.Windows.Forms.Panel();
            this.button_TerminalCloseBatch = new System.Windows.Forms.Button();
            this.button_CloseBatchAll = new System.Windows.Forms.Button();
            this.textBox_TerminalId = new System.Windows.Forms.TextBox();
            this.groupBox_CardEntryOptions = new System.Windows.Forms.GroupBox();
            this.button_UpdateCardEntryOptions = new System.Windows.Forms.Button();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.panel5 = new System.Windows.Forms.Panel();
            this.button_SetTipAmount = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.textBox_TipAmount = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.groupBox_QuanedorProcessorOptions = new System.Windows.Forms.GroupBox();
            this.button_QuanedorProcessorOptions = new System.Windows.Forms.Button();
            this.groupBox_GiftCards = new System.Windows.Forms.GroupBox();
            this.button_GiftCards = new System.Windows.Forms.Button();
            this.panel3 = new System.Windows.Forms.Panel();
            this.button_auto_close = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.textBox2 = new System.Windows.Forms.TextBox();
            this.contextMenuStrip.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel_Container.SuspendLayout();
            this.panel_Options.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox_ReprintTransaction.SuspendLayout();
            this.groupBox_CloseBatch.SuspendLayout();
            this.panel2.SuspendLayout();
            this.groupBox_CardEntryOptions.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.panel5.SuspendLayout();
            this.groupBox_QuanedorProcessorOptions.SuspendLayout();
            this.groupBox_GiftCards.SuspendLayout();
            this.panel3.SuspendLayout();
            this.SuspendLayout();
            // 
            // button_Cancel
            // 
            resources.ApplyResources(this.button_Cancel, "button_Cancel");
            this.button_Cancel.Name = "button_Cancel";
            this.button_Cancel.UseVisualStyleBackColor = true;
            // 
            // notifyIcon
            // 
            this.notifyIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info;
            resources.ApplyResources(this.notifyIcon, "notifyIcon");
            this.notifyIcon.ContextMenuStrip = this.contextMenuStrip;
            // 
            // contextMenuStrip
            // 
            this.contextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripMenuItem_Configure,
            this.toolStripSeparator1,
            this.toolStripMenuItem_Exit});
            this.contextMenuStrip.Name = "contextMenuStrip";
            resources.ApplyResources(this.contextMenuStrip, "contextMenuStrip");
            // 
            // toolStripMenuItem_Configure
            // 
            this.toolStripMenuItem_Configure.Name = "toolStripMenuItem_Configure";
            resources.ApplyResources(this.toolStripMenuItem_Configure, "toolStripMenuItem_Configure");
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // toolStripMenuItem_Exit
            // 
            this.toolStripMenuItem_Exit.Name = "toolStripMenuItem_Exit";
            resources.ApplyResources(this.toolStripMenuItem_Exit, "toolStripMenuItem_Exit");
            // 
            // panel1
            // 
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Controls.Add(this.button_Configure);
            this.panel1.Controls.Add(this.button_Cancel);
            this.panel1.Name = "panel1";
            // 
            // button_Configure
            // 
            resources.ApplyResources(this.button_Configure, "button_Configure");
            this.button_Configure.Name = "button_Configure";
            this.button_Configure.UseVisualStyleBackColor = true;
            // 
            // panel_Container
            // 
            resources.ApplyResources(this.panel_Container, "panel_Container");
            this.panel_Container.Controls.Add(this.panel_Options);
            this.panel_Container.Name = "panel_Container";
            // 
            // panel_Options
            // 
            resources.ApplyResources(this.panel_Options, "panel_Options");
            this.panel_Options.Controls.Add(this.groupBox4);
            this.panel_Options.Controls.Add(this.groupBox_ReprintTransaction);
            this.panel_Options.Controls.Add(this.groupBox_CloseBatch);
            this.panel_Options.Controls.Add(this.groupBox_CardEntryOptions);
            this.panel_Options.Controls.Add(this.groupBox2);
            this.panel_Options.Controls.Add(this.label4);
            this.panel_Options.Controls.Add(this.groupBox_QuanedorProcessorOptions);
            this.panel_Options.Controls.Add(this.groupBox_GiftCards);
            this.panel_Options.Name = "panel_Options";
            // 
            // groupBox4
            // 
            resources.ApplyResources(this.groupBox4, "groupBox4");
            this.groupBox4.Controls.Add(this.button_ValidateLastTransaction);
            this.groupBox4.Controls.Add(this.textBox1);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.TabStop = false;
            // 
            // button_ValidateLastTransaction
            // 
            resources.ApplyResources(this.button_ValidateLastTransaction, "button_ValidateLastTransaction");
            this.button_ValidateLastTransaction.Name = "button_ValidateLastTransaction";
            this.button_ValidateLastTransaction.UseVisualStyleBackColor = true;
            // 
            // textBox1
            // 
            resources.ApplyResources(this.textBox1, "textBox1");
            this.textBox1.Name = "textBox1";
            // 
            // groupBox_ReprintTransaction
            // 
            resources.ApplyResources(this.groupBox_ReprintTransaction, "groupBox_ReprintTransaction");
            this.groupBox_ReprintTransaction.Controls.Add(this.button_ReprintLastTransaction);
            this.groupBox_ReprintTransaction.Controls.Add(this.textBox_RegisterId);
            this.groupBox_ReprintTransaction.Name = "groupBox_ReprintTransaction";
            this.groupBox_ReprintTransaction.TabStop = false;
            // 
            // button_ReprintLastTransaction
            // 
            resources.ApplyResources(this.button_ReprintLastTransaction, "button_ReprintLastTransaction");
            this.button_ReprintLastTransaction.Name = "button_ReprintLastTransaction";
            this.button_ReprintLastTransaction.UseVisualStyleBackColor = true;
            // 
            // textBox_RegisterId
            // 
            resources.ApplyResources(this.textBox_RegisterId, "textBox_RegisterId");
            this.textBox_RegisterId.Name = "textBox_RegisterId";
            // 
            // groupBox_CloseBatch
            // 
            resources.ApplyResources(this.groupBox_CloseBatch, "groupBox_CloseBatch");
            this.groupBox_CloseBatch.Controls.Add(this.panel3);
            this.groupBox_CloseBatch.Controls.Add(this.button_GetBatchTotals);
            this.groupBox_CloseBatch.Controls.Add(this.panel2);
            this.groupBox_CloseBatch.Name = "groupBox_CloseBatch";
            this.groupBox_CloseBatch.TabStop = false;
            // 
            // button_GetBatchTotals
            // 
            resources.ApplyResources(this.button_GetBatchTotals, "button_GetBatchTotals");
            this.button_GetBatchTotals.Name = "button_GetBatchTotals";
            this.button_GetBatchTotals.UseVisualStyleBackColor = true;
            // 
            // panel2
            // 
            resources.ApplyResources(this.panel2, "panel2");
            this.panel2.Controls.Add(this.button_TerminalCloseBatch);
            this.panel2.Controls.Add(this.button_CloseBatchAll);
            this.panel2.Controls.Add(this.textBox_TerminalId);
            this.panel2.Name = "panel2";
            // 
            // button_TerminalCloseBatch
            // 
            resources.ApplyResources(this.button_TerminalCloseBatch, "button_TerminalCloseBatch");
            this.button_TerminalCloseBatch.Name = "button_TerminalCloseBatch";
            this.button_TerminalCloseBatch.UseVisualStyleBackColor = true;
            // 
            // button_CloseBatchAll
            // 
            resources.ApplyResources(this.button_CloseBatchAll, "button_CloseBatchAll");
            this.button_CloseBatchAll.Name = "button_CloseBatchAll";
            this.button_CloseBatchAll.UseVisualStyleBackColor = true;
            // 
            // textBox_TerminalId
            // 
            resources.ApplyResources(this.textBox_TerminalId, "textBox_TerminalId");
            this.textBox_TerminalId.Name = "textBox_TerminalId";
            // 
            // groupBox_CardEntryOptions
            // 
            this.groupBox_CardEntryOptions.Controls.Add(this.button_UpdateCardEntryOptions);
            resources.ApplyResources(this.groupBox_CardEntryOptions, "groupBox_CardEntryOptions");
            this.groupBox_CardEntryOptions.Name = "groupBox_CardEntryOptions";
            this.groupBox_CardEntryOptions.TabStop = false;
            // 
            // button_UpdateCardEntryOptions
            // 
            resources.ApplyResources(this.button_UpdateCardEntryOptions, "button_UpdateCardEntryOptions");
            this.button_UpdateCardEntryOptions.Name = "button_UpdateCardEntryOptions";
            this.button_UpdateCardEntryOptions.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Controls.Add(this.panel5);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            // 
            // panel5
            // 
            resources.ApplyResources(this.panel5, "panel5");
            this.panel5.Controls.Add(this.button_SetTipAmount);
            this.panel5.Controls.Add(this.label3);
            this.panel5.Controls.Add(this.textBox_TipAmount);
            this.panel5.Name = "panel5";
            // 
            // button_SetTipAmount
            // 
            resources.ApplyResources(this.button_SetTipAmount, "button_SetTipAmount");
            this.button_SetTipAmount.Name = "button_SetTipAmount";
            this.button_SetTipAmount.UseVisualStyleBackColor = true;
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            // 
            // textBox_TipAmount
            // 
            resources.ApplyResources(this.textBox_TipAmount, "textBox_TipAmount");
            this.textBox_TipAmount.Name = "textBox_TipAmount";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // groupBox_QuanedorProcessorOptions
            // 
            this.groupBox_QuanedorProcessorOptions.Controls.Add(this.button_QuanedorProcessorOptions);
            resources.ApplyResources(this.groupBox_QuanedorProcessorOptions, "groupBox_QuanedorProcessorOptions");
            this.groupBox_QuanedorProcessorOptions.Name = "groupBox_QuanedorProcessorOptions";
            this.groupBox_QuanedorProcessorOptions.TabStop = false;
            // 
            // button_QuanedorProcessorOptions
            // 
            resources.ApplyResources(this.button_QuanedorProcessorOptions, "button_QuanedorProcessorOptions");
            this.button_QuanedorProcessorOptions.Name = "button_QuanedorProcessorOptions";
            this.button_QuanedorProcessorOptions.UseVisualStyleBackColor = true;
            // 
            // groupBox_GiftCards
            // 
            this.groupBox_GiftCards.Controls.Add(this.button_GiftCards);
            resources.ApplyResources(this.groupBox_GiftCards, "groupBox_GiftCards");
            this.groupBox_GiftCards.Name = "groupBox_GiftCards";
            this.groupBox_GiftCards.TabStop = false;
            // 
            // button_GiftCards
            // 
            resources.ApplyResources(this.button_GiftCards, "button_GiftCards");
            this.button_GiftCards.Name = "button_GiftCards";
            this.button_GiftCards.UseVisualStyleBackColor = true;
            // 
            // panel3
            // 
            resources.ApplyResources(this.panel3, "panel3");
            this.panel3.Controls.Add(this.button_auto_close);
            this.panel3.Controls.Add(this.button2);
            this.panel3.Controls.Add(this.textBox2);
            this.panel3.Name = "panel3";
            // 
            // button_auto_close
            // 
            resources.ApplyResources(this.button_auto_close, "button_auto_close");
            this.button_auto_close.Name = "button_auto_close";
            this.button_auto_close.UseVisualStyleBackColor = true;
            // 
            // button2
            // 
            resources.ApplyResources(this.button2, "button2");
            this.button2.Name = "button2";
            this.button2.UseVisualStyleBackColor = true;
            // 
            // textBox2
            // 
            resources.ApplyResources(this.textBox2, "textBox2");
            this.textBox2.Name = "textBox2";
            // 
            // DorneMexForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panel_Container);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DorneMexForm";
            this.ShowIcon = false;
            this.TopMost = true;
            this.contextMenuStrip.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.panel_Container.ResumeLayout(false);
            this.panel_Container.PerformLayout();
            this.panel_Options.ResumeLayout(false);
            this.panel_Options.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.groupBox_ReprintTransaction.ResumeLayout(false);
            this.groupBox_ReprintTransaction.PerformLayout();
            this.groupBox_CloseBatch.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.groupBox_CardEntryOptions.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.panel5.ResumeLayout(false);
            this.panel5.PerformLayout();
            this.groupBox_QuanedorProcessorOptions.ResumeLayout(false);
            this.groupBox_GiftCards.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button button_Cancel;
        private System.Windows.Forms.NotifyIcon notifyIcon;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem_Exit;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem_Configure;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button button_Configure;
        private System.Windows.Forms.Panel panel_Container;
        private System.Windows.Forms.Panel panel_Options;
        private System.Windows.Forms.GroupBox groupBox_CloseBatch;
        private System.Windows.Forms.Button button_GetBatchTotals;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Button button_TerminalCloseBatch;
        private System.Windows.Forms.Button button_CloseBatchAll;
        private System.Windows.Forms.TextBox textBox_TerminalId;
        private System.Windows.Forms.GroupBox groupBox_ReprintTransaction;
        private System.Windows.Forms.Button button_ReprintLastTransaction;
        private System.Windows.Forms.TextBox textBox_RegisterId;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Panel panel5;
        private System.Windows.Forms.Button button_SetTipAmount;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox textBox_TipAmount;
        private System.Windows.Forms.GroupBox groupBox_GiftCards;
        private System.Windows.Forms.Button button_GiftCards;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Button button_ValidateLastTransaction;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.GroupBox groupBox_QuanedorProcessorOptions;
        private System.Windows.Forms.Button button_QuanedorProcessorOptions;
        private System.Windows.Forms.GroupBox groupBox_CardEntryOptions;
        private System.Windows.Forms.Button button_UpdateCardEntryOptions;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Button button_auto_close;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.TextBox textBox2;
    }
}

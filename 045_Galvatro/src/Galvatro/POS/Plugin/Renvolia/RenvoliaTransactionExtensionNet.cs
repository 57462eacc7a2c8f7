/*
 * Connects the POS engine's transaction-extension callbacks to a payment host over TCP, and
 * answers each callback with a formatted ParameterBlock string. SetConfiguration loads settings
 * from an XML main file and from a [Renvolia] section of a local INI file, and Setup edits those
 * settings and saves them. BeginTransaction through EndTransaction keep per-sale state in a shared
 * RenvoliaTransRequest. Tender fills that request and starts a worker thread that sends its XML
 * and reads back an XML reply. The worker stores the result and the receipts in fields, then posts
 * TenderCompletion to the synchronization context captured in Tender. AfterTender hands the stored
 * result back and clears it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Galvatro.Logs;
using Galvatro.POS.Plugin.Renvolia;
using Galvatro.POS.Plugin.Renvolia.Properties;
using Galvatro.POS.Plugin.Renvolia.UI;
using Galvatro.Utils;
using IPOSPlugin;
using POSPlugin;
using ReceiptType = POSPlugin.ParameterBlock.ReceiptType;

namespace Galvatro.POS.Plugin.Renvolia
{
    /// <summary>
    /// This class implements the IPOSTransactionExtension_5_0_5 interface.
    /// When a .NET plugin is selected in the Galvatro administration, the 
    /// POS engine initializes the class via this interface. 
    /// </summary>
    [Guid("3F24C651-528E-46F3-8613-DF88B4842EBD")]
    [ClassInterface(ClassInterfaceType.None)]
    public class RenvoliaTransactionExtensionNet : IPOSTransactionExtension_5_0_5
    {
        #region Plugin information
        /// <summary>
        /// Holds the same GUID as the class's Guid attribute. Both registration functions pass this
        /// string to RegisterAsPOSPluginClass, so the two values have to be changed together or the
        /// plugin is registered under a different class id.
        /// </summary>
        private const string kClassPOSTransactionExtensionNet =
            "{3F24C651-528E-46F3-8613-DF88B4842EBD}";
        /// <summary>
        /// Reported as Name by Init, and sent as PluginName on every call this class makes into the
        /// POS: messages, prompts, lists, receipts, discounts, item sales and completions.
        /// </summary>
        private const string kClassName = "Renvolia";
        private const string kClassDescription = "Renvolia Plug-in for Galvatro";
        /// <summary>
        /// Init reports kVersionMajor.kVersionMinor as ParamsVersion, here "1.8". It also passes
        /// both numbers to IsParamsVersionOK, which decides whether the POS's parameter version is
        /// accepted.
        /// </summary>
        private const int kVersionMajor = 1;
        private const int kVersionMinor = 8;
        /// <summary>
        /// Set in Open from the object the POS passes in. Every DisplayMessage, Prompt, Receipt,
        /// Discount and completion call goes through it, so those calls need Open to have run
        /// first.
        /// </summary>
        private IPOS POS { get; set; }

        [ComRegisterFunction]
        [ComVisible(false)]
        private static void RegisterFunction(string sKey)
        {
            // Runs during COM registration of the assembly. The true flag registers the class as a
            // POS plugin, and UnregisterFunction passes false with the same GUID to remove it.
            POSIntf.RegisterAsPOSPluginClass(new Guid(kClassPOSTransactionExtensionNet), true);
        }

        [ComUnregisterFunction]
        [ComVisible(false)]
        private static void UnregisterFunction(string sKey)
        {
            POSIntf.RegisterAsPOSPluginClass(new Guid(kClassPOSTransactionExtensionNet), false);
        }
        #endregion

        #region Cashier information
        /// <summary>
        /// Filled by Login from the CashierID, CashierLang, CashierName and CashierNumb parameters.
        /// Tender copies CashierId into the request, and the worker adds the id, name and number to
        /// an approved tender's result. Nothing here clears them on Logout.
        /// </summary>
        private string CashierId { get; set; }
        private string CashierLangage { get; set; }
        private string CashierName { get; set; }
        private string CashierNumber { get; set; }
        #endregion

        #region Calling application information
        /// <summary>
        /// Created in the constructor before any interface method can run, so every method can log.
        /// The file lives in the plugins log folder and takes the assembly file name with a .log
        /// extension.
        /// </summary>
        private DailyLog Log { get; set; }
        /// <summary>
        /// MainIniFile and LocalIniFile are set by SetConfiguration. The main file holds the
        /// settings XML, and the local file holds a [Renvolia] INI section whose values override
        /// the XML on load.
        /// </summary>
        private string MainIniFile { get; set; }
        private string SystemLanguage { get; set; }
        private string LocalIniFile { get; set; }
        private string LanguageFolder { get; set; }
        /// <summary>
        /// StoreNumb, TermNumb and LeadingZeros are parsed from SetConfiguration's parameters and
        /// keep their values for the life of the object.
        /// </summary>
        private int StoreNumb { get; set; }
        private int TermNumb { get; set; }
        private int LeadingZeros { get; set; }
        #endregion

        #region Transaction runtime information
        /// <summary>
        /// Set from TransNumb in BeginTransaction and written into the request as ReqTransId.
        /// ResetTransaction puts it back to 0 at the end, hold or cancel of a sale.
        /// </summary>
        private int TransactionNumber { get; set; }
        /// <summary>
        /// ItemSold updates LastItemID only while InDiscount is false, so discount lines sent by
        /// this plugin are never taken as the last sold item. ItmeDiscountFromthread discounts
        /// LastItemID, and LastDiscountItemID records the POS item id of the discount it created so
        /// RemoveItemDiscountFromthread can remove it.
        /// </summary>
        private string LastItemID { get; set; }
        private string LastDiscountItemID { get; set; }
        private bool InDiscount { get; set; }
        #endregion

        /// <summary>
        /// Holds the result of the current tender. It is built on the worker thread, sent to the
        /// POS by TenderCompletion, and returned by AfterTender, which then replaces it with an
        /// empty block. ResetTransaction also replaces it.
        /// </summary>
        private ParameterBlock _paymentDetails = new ParameterBlock();
        /// <summary>
        /// The receipt texts and the merchant-copy flag come from the host reply. TenderCompletion
        /// prints each text that is not blank, split into lines on CRLF, and ResetTransaction
        /// clears all three.
        /// </summary>
        private string _renvoliaReceipt_Customer = string.Empty;
        private string _renvoliaReceipt_Merchant = string.Empty;
        private bool _renvoliaReceipt_MerchantCopyRequired = false;
        /// <summary>
        /// Loaded by SetConfiguration and edited by Setup through the settings form. Tender and the
        /// worker read it for host, port, timeout, location and register ids, minimum credit and
        /// the tip rules. Close sets it to null.
        /// </summary>
        private RenvoliaSettings _renvoliaSettings = new RenvoliaSettings();
        private RenvoliaSettings RenvoliaSettings { get { return _renvoliaSettings; } set { _renvoliaSettings = value; } }

        /// <summary>
        /// True only while the worker thread connects, exchanges data and parses the reply. While
        /// it is set, CancelSale and AbortAsyncOperation refuse with the
        /// MESSAGE_CANCEL_TRANS_FROM_PINPAD text instead of touching the sale.
        /// </summary>
        private bool _processingRenvoliaTransaction = false;

        /// <summary>
        /// The per-sale request object. ResetTransaction replaces it, BeginTransaction sets refund
        /// mode and ReqTransId, and Tender fills request type, card type, action, ids and amount.
        /// The worker then serialises it through its Xml property.
        /// </summary>
        private RenvoliaTransRequest RenvoliaTransRequest { get; set; }

        /// <summary>
        /// The socket connection takes its host and port from RenvoliaSettings, not from these
        /// public properties.
        /// </summary>
        public string HostIPAddress { get; set; }
        public int HostPort { get; set; }
        public string RegisterId { get; set; }

        /// <summary>
        /// Creates the plugin, its log and the transaction request.
        /// </summary>
        public RenvoliaTransactionExtensionNet()
        {
            // we need a synchronization context for secondary threads' status
            // updates
            SynchronizationContext.SetSynchronizationContext(
                new WindowsFormsSynchronizationContext());

            // The log folder is derived from where this assembly was loaded from, at the plugins
            // sub-folder level.
            string assemblyPath = Assembly.GetExecutingAssembly().Location;
            string logPath = 
                PathControl.ClassLibraryLogPath(assemblyPath, PathControl.SubFolderLevel.Plugins);
            string logName = Path.ChangeExtension(Path.GetFileName(assemblyPath), ".log");
            Log = new DailyLog(logPath, logName, 60) { ExtendedPrecision = true, LogThread = true, IsEnable = true };
            Log.LogInformation("IPOSTransactionExtention Initialize.");

            // SynchronizationContext.Current is per thread. If Tender later runs on this same
            // thread, it captures this WindowsFormsSynchronizationContext, and results from worker
            // threads are posted to this thread's message loop.
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
            // Gives the plugin a request object before the first BeginTransaction resets it.
            RenvoliaTransRequest = new RenvoliaTransRequest();
        }

        /// <summary>
        /// Part of IPOSTransactionExtension interface definition.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Init(string inParams, out string outParams)
        {
            Log.LogInformation(string.Format("Init inParams: {0}", inParams));

            ParameterBlock outParamBlock = new ParameterBlock();

            // The finally assigns outParams even when an exception escapes the try. The exception
            // still reaches the caller, and in that case the closing log line is skipped.
            try
            {
                outParamBlock["Name"] = kClassName;
                outParamBlock["Desc"] = kClassDescription;
                outParamBlock["FileVersion"] = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                outParamBlock["ParamsVersion"] = String.Format("{0}.{1}", kVersionMajor, kVersionMinor);

                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                // SystemLanguage is stored before the version check, so it is kept even when the
                // POS version is rejected.
                SystemLanguage = inParamBlock["SystemLang"];

                // Take care of versioning...
                if (inParamBlock.IsParamsVersionOK(kVersionMajor, kVersionMinor))
                {
                    // ... or, do the initialization.
                    outParamBlock["Res"] = "0";

                    // The POS should normally not look for a SubTotal key press.
                    outParamBlock.AddParameter("SubTotalRequired", false);

                    outParamBlock.AddParameter("ItemSoldBehavior", 1);
                }
                else
                {
                    // A rejected version returns Res 101 with the required minimum in ResDesc, for
                    // example "Required at least version 1.8". SubTotalRequired and
                    // ItemSoldBehavior are not sent in that case.
                    outParamBlock["Res"] = "101";
                    outParamBlock["ResDesc"] = String.Format(
                        "Required at least version {0}.{1}", kVersionMajor, kVersionMinor);
                }
            }
            finally
            {
                outParams = outParamBlock.FormatParametersToString();
            }

            Log.LogInformation(string.Format("Init outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension interface definition.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void SetConfiguration(string inParams, out string outParams)
        {
            Log.LogInformation(string.Format("SetConfiguration inParams: {0}", inParams));
            try
            {
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                MainIniFile = inParamBlock["MainIniFile"];
                LocalIniFile = inParamBlock["LocalIniFile"];
                LanguageFolder = inParamBlock["LanguageFolder"];
                StoreNumb = inParamBlock.GetIntParameter("StoreNumb");
                TermNumb = inParamBlock.GetIntParameter("TermNumb");
                LeadingZeros = inParamBlock.GetIntParameter("LeadingZeros");

                // The configuration file paths must be set first, because LoadRenvoliaSettings
                // reads both files.
                LoadRenvoliaSettings();
            }
            catch (Exception ex)
            {
                // Any exception is only logged, including a parse error or a settings load that
                // throws, and the POS still receives empty outParams. A false return from
                // LoadRenvoliaSettings, such as a missing main file, shows up only in the log as
                // well.
                Log.LogInformation(string.Format("SetConfiguration exception: {0}", ex.ToString()));
            }
            outParams = string.Empty;
            Log.LogInformation(string.Format("SetConfiguration outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Setup(string inParams, out string outParams)
        {
            Log.LogInformation(string.Format("Setup inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            // changed and saveFailed decide which result is written. A failed save gives Res 105
            // with Changed false; otherwise Res is 0 and Changed tells whether the form was
            // confirmed and saved.
            bool changed = false;
            bool saveFailed = false;
            try
            {
                // ConfigureSettings takes the settings field by ref, so the form may edit or
                // replace the object the rest of the plugin reads. A true return means the
                // operator confirmed the changes.
                if (SettingsForm.ConfigureSettings(ref _renvoliaSettings))
                {
                    // SaveRenvoliaSettings writes the XML main file and the [Renvolia] section of
                    // the local file. It returns false if either write failed, and it has already
                    // shown an error message in that case.
                    if (!SaveRenvoliaSettings())
                    {
                        outParamBlock["Res"] = "105";
                        outParamBlock.AddParameter("Changed", false);
                        saveFailed = true;
                    }
                    else
                    {
                        changed = true;
                    }
                }
                else
                {
                    // On cancel the settings are reloaded from both files, so the in-memory values
                    // again match what is stored on disk, even if the form changed the object
                    // before it was dismissed.
                    LoadRenvoliaSettings();
                }

                if (!saveFailed)
                {
                    outParamBlock["Res"] = "0";
                    outParamBlock.AddParameter("Changed", changed);
                }
            }
            catch (System.Exception ex)
            {
                // If the form or the save throws, the block ends with Res 105 and the exception
                // message, and no Changed parameter is added.
                FormatExceptionResultBlock(ex, outParamBlock);
            }
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(string.Format("Setup outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This is called when the POS has finished loading all plugins.
        /// You will typically store the 
        /// reference to the POS. From this interface, you can call IPOS methods 
        /// to get header or line information 
        /// or to set header scope without too much round trip communications.
        /// </summary>
        /// <param name="inPOS"></param>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Open(object inPOS, string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Open inParams: {0}", inParams));
            try
            {
                // The "as" cast gives null when the object does not implement IPOS. The IPOS_4_1_3
                // check only chooses which line is logged and does not change behaviour.
                POS = inPOS as IPOS;
                if (POS is IPOS_4_1_3)
                {
                    Log.LogInformation("POS is IPOS_4_1_3");
                }
                else
                {
                    Log.LogInformation("POS is IPOS");
                }

                ParameterBlock outParamBlock = new ParameterBlock();
                outParamBlock["Res"] = "0";
                outParams = outParamBlock.FormatParametersToString();
                Log.LogInformation(String.Format("Open outParams: {0}", outParams));
            }
            catch (Exception ex)
            {
                // On an exception only a failure block is built, and the Open outParams log line
                // is skipped.
                outParams = FormatExceptionResultBlock(ex);
            }
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This is called when the POS closes. You should normally 
        /// close down anything you did in the CPOSTransactionExtension_4_1_3_Impl::Open function.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Close(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Close inParams: {0}", inParams));
            // Close drops the POS reference, the request and the settings. Nothing here builds
            // them again; ResetTransaction creates a new request, but the settings object is only
            // replaced through Setup's form.
            POS = null;
            this.RenvoliaTransRequest = null;
            _renvoliaSettings = null;
            outParams = "";
            Log.LogInformation(String.Format("Close outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Optional. The POS regularly calls the Timer function, while operational.
        /// Be sure to implement this function with code wise execution time. The timer 
        /// function should typically return the same information as 
        /// CPOSTransactionExtension_4_1_3_Impl::CancelSale would do.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Timer(string inParams, out string outParams)
        {
            // Returns an empty string on every tick and does no work, so polling costs nothing.
            outParams = string.Empty;
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void AbortAsyncOperation(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("AbortAsyncOperation inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            // While a tender is in flight it is not aborted from here. Res 110 with the
            // MESSAGE_CANCEL_TRANS_FROM_PINPAD text points the operator elsewhere. Otherwise Res 0
            // is returned and no state changes.
            if (_processingRenvoliaTransaction)
            {
                outParamBlock["Res"] = "110";
                outParamBlock["ResDesc"] = Resources.MESSAGE_CANCEL_TRANS_FROM_PINPAD;
            }
            else
            {
                outParamBlock["Res"] = "0";
            }
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("AbortAsyncOperation outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This is called from the POS framework when an operator login 
        /// is is made.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Login(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Login inParams: {0}", inParams));

            ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
            CashierId = inParamBlock["CashierID"];
            CashierLangage = inParamBlock["CashierLang"];
            CashierName = inParamBlock["CashierName"];
            CashierNumber = inParamBlock["CashierNumb"];
            // Resources.Culture sets the language of every resource message the plugin shows
            // afterwards. The CultureInfo constructor throws for a name it does not recognise, and
            // Login has no handler, so that exception reaches the POS.
            Resources.Culture = new CultureInfo(CashierLangage.ToLower());

            outParams = "";
            Log.LogInformation(String.Format("Login outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This is called from the POS framework when an operator logout is done.
        /// You should typically reset your operator information.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Logout(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Logout inParams: {0}", inParams));

            // The cashier fields set by Login are left as they were after logout.
            outParams = "";
            Log.LogInformation(String.Format("Logout outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_3_19 interface definition.
        /// This is called from when a new transaction is started just before the initial display and
        /// before the transaction number is assigned.
        /// You should reset your total information for a new transaction.
        /// If in refund mode, string ParameterBlock.KEY_REFUND_MODE will be present and true.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void BeginTransaction(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("BeginTransaction inParams: {0}", inParams));
            try
            {
                // ResetTransaction runs first because it replaces RenvoliaTransRequest. Refund
                // mode or ReqTransId set before it would be lost with the old object.
                ResetTransaction();
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                TransactionNumber = inParamBlock.GetIntParameter("TransNumb");
                // RefundMode or Reversal set to true puts the whole sale in refund mode. Tender
                // later turns that into a REFUND action with a negative amount, whatever sign the
                // tender has.
                RenvoliaTransRequest.IsRefundMode = inParamBlock.GetBoolParameter("RefundMode") || inParamBlock.GetBoolParameter("Reversal");
                RenvoliaTransRequest.ReqTransId = TransactionNumber.ToString();

                ParameterBlock outParamBlock = new ParameterBlock();
                outParamBlock["Res"] = "0";
                outParams = outParamBlock.FormatParametersToString();
            }
            catch (Exception ex)
            {
                // Logs the incoming parameters together with the current _paymentDetails block
                // before answering with Res 105 and the exception message.
                Log.LogInformation(string.Format("BeginTransaction inParams: IN:\r\n{0}\r\nOUT:\r\n{1}",
                    inParams,
                    _paymentDetails));
                outParams = FormatExceptionResultBlock(ex);
            }
            Log.LogInformation(String.Format("BeginTransaction outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when a transaction has completed.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void EndTransaction(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("EndTransaction inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            try
            {
                // Clears the receipts, the payment details and the request of the finished sale. A
                // tender result not yet taken by AfterTender is discarded here.
                ResetTransaction();
                outParamBlock["Res"] = "0";
            }
            catch (Exception ex)
            {
                FormatExceptionResultBlock(ex, outParamBlock);
            }
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("EndTransaction outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called just before a transaction is held.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void BeforeHold(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("BeforeHold inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("BeforeHold outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when a transaction is held.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void Hold(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Hold inParams: {0}", inParams));

            // A held sale loses its plugin state here. RestoreHold below does not rebuild it, so
            // refund mode and TransactionNumber stay at their reset values until the next
            // BeginTransaction.
            ResetTransaction();

            outParams = "";
            Log.LogInformation(String.Format("Hold outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when a transaction is restored from 
        /// hold. 4_1_2 and later: this function is no longer called if the POS AP is restored from hibernation.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void RestoreHold(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("RestoreHold inParams: {0}", inParams));

            outParams = "";
            Log.LogInformation(String.Format("RestoreHold outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when the operator has canceled a 
        /// transaction with the Abort key.
        /// </summary>
        /// <param name="inParams"></param>
        /// <param name="outParams"></param>
        public void CancelSale(string inParams, out string outParams)
        {
            Log.LogInformation(string.Format("CancelSale inParams: {0}", inParams));
            outParams = string.Empty;
            try
            {
                // While the worker thread is talking to the host, the sale is not cancelled: Res
                // 105 and the MESSAGE_CANCEL_TRANS_FROM_PINPAD text go back and all state stays.
                // Otherwise the state is reset and outParams stays empty.
                if (_processingRenvoliaTransaction)
                {
                    ParameterBlock outParamBlock = new ParameterBlock();
                    outParamBlock.AddParameter("Res", "105");
                    outParamBlock.AddParameter("ResDesc", Resources.MESSAGE_CANCEL_TRANS_FROM_PINPAD);
                    outParams = outParamBlock.FormatParametersToString();
                }
                else
                {
                    ResetTransaction();
                }
            }
            catch (Exception ex)
            {
                // Errors are only logged, and outParams keeps whatever was assigned before the
                // failure, at least the empty string set above.
                Log.LogInformation(string.Format("CancelSale exception: {0}", ex.ToString()));
            }
            Log.LogInformation(string.Format("CancelSale outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when the operator 
        /// starts a transaction reversal validation.
        /// </summary>
        /// <param name="InParams"></param>
        /// <param name="OutParams"></param>
        public void StartReversalValidation(string InParams, out string OutParams)
        {
            Log.LogInformation(string.Format("StartReversalValidation inParams: {0}", InParams));
            OutParams = string.Empty;
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when the operator ends 
        /// a transaction reversal validation.
        /// </summary>
        /// <param name="InParams"></param>
        /// <param name="OutParams"></param>
        public void EndReversalValidation(string InParams, out string OutParams)
        {
            Log.LogInformation(string.Format("EndReversalValidation inParams: {0}", InParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            OutParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(string.Format("EndReversalValidation outParams: {0}", OutParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event customer entered.
        /// </summary>
        public void BeforeCustomerSelected(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("BeforeCustomerEntered inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("BeforeCustomerEntered outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event customer entered.
        /// </summary>
        public void CustomerSelected(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("CustomerSelected inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("CustomerSelected outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event customer changed or removed.
        /// </summary>
        public void CustomerRemoved(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("CustomerChangedRemoved inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("CustomerChangedRemoved outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event customer entered.
        /// </summary>
        public void BeforeLoyaltyCardEntered(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("BeforeLoyaltyCardSelected inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("BeforeLoyaltyCardSelected outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event loyalty card entered.
        /// </summary>
        public void LoyaltyCardEntered(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("LoyaltyCardSelected inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("LoyaltyCardSelected outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event loyalty card changed or removed.
        /// </summary>
        public void LoyaltyCardRemoved(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("LoyaltyCardChangedRemoved inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("LoyaltyCardChangedRemoved outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event item before sold.
        /// </summary>
        public void ItemBeforeSold(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("ItemBeforeSold inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("ItemBeforeSold outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event a plugin or global discount was sent to the POS or the last item is changed.
        /// </summary>
        public void ItemSold(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("ItemSold inParams: {0}", inParams));
            try
            {
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                // ItemSold can arrive while this plugin is sending a discount. InDiscount stops
                // that discount line from replacing LastItemID, which ItmeDiscountFromthread later
                // uses as the item to discount.
                if (!InDiscount)
                {
                    LastItemID = inParamBlock["ItemID"];
                }
                string itemNumb = inParamBlock["ItemNumb"];
            }
            catch (Exception ex)
            {
                Log.LogInformation(String.Format("ItemSold exception: {0}", ex.ToString()));
            }
            outParams = "";
            Log.LogInformation(String.Format("ItemSold outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event an item sold was refreshed (on quanity for example).
        /// </summary>
        public void ItemRefresh(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("ItemRefresh inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("ItemRefresh outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event item voided. Only relevant if a void item key is used to void one or more items.
        /// </summary>
        public void ItemVoided(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("ItemVoided inParams: {0}", inParams));
            outParams = "";
            Log.LogInformation(String.Format("ItemVoided outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Called when subtotal is pressed. Return Proceed to let the subtotal proceed, 
        /// or POS STATUS FAILED to block subtotal process.
        /// </summary>
        public void SubTotal(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("SubTotal inParams: {0}", inParams));

            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("SubTotal outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called before a tender portion has 
        /// been selected (for example before Change, 
        /// a payment mode key etc.). If the returned status is PLUGIN_DONE 
        /// the tender is considered to be done and will not be sent to the POS framework.
        /// The remaining amount to pay will also be updated to the extension. 
        /// If the returned status is PLUGIN_PROCEED, the tender is regarded as pending 
        /// and it is sent to the POS framework.
        /// </summary>
        public void BeforeTender(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("BeforeTender inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("BeforeTender outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the tendering (payment).
        /// This function MUST NOT be blocking (must not wait for any user action). 
        /// The transaction is processed on a separate thread, which calls 
        /// IPOS_4_1_4::TenderCompletion when the tender operation is completed. 
        /// </summary>
        public void Tender(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Tender inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();
            try
            {
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                int tenderFunction = inParamBlock.GetIntParameter("TenderFunction");
                int originalFunction = inParamBlock.GetIntParameter("OriginalFunction");
                // Amounts arrive as decimal currency and become integer cents. Convert.ToInt32 on
                // a decimal rounds halves to even: 12.34 becomes 1234, and 0.125 times 100 gives
                // 12.5, which becomes 12.
                int tenderAmount = Convert.ToInt32(
                    inParamBlock.GetDecimalParameter("TenderAmount") * 100);
                int remainingToPay = Convert.ToInt32(
                    inParamBlock.GetDecimalParameter("RemainingToPay") * 100);
                int saleTotalAmount = Convert.ToInt32(
                    inParamBlock.GetDecimalParameter("SaleTotalAmount") * 100);
                int fsaAmount = Convert.ToInt32(
                    inParamBlock.GetDecimalParameter("FSAAmount") * 100);
                int fsaRxAmount = Convert.ToInt32(
                    inParamBlock.GetDecimalParameter("FSARxAmount") * 100);
                // CardArgument is upper-cased once here, so the later ToUpper calls and the switch
                // always compare upper-case text.
                string transactionCardType = inParamBlock["CardArgument"].ToUpper();
                string contextID = inParamBlock["ContextID"];

                string err = string.Empty;
                // A tender is a refund when its amount is negative, when the card argument is
                // REVERSAL, or when BeginTransaction put the request in refund mode.
                bool isRefundTransation = (tenderAmount < 0) || (transactionCardType.Equals("REVERSAL")) || (this.RenvoliaTransRequest.IsRefundMode);

                // CREDIT is the default request type. It stays for any card argument the switch
                // below does not list, such as REVERSAL or an unknown word, and CardType is then
                // left unset.
                this.RenvoliaTransRequest.RequestType = RenvoliaTransRequest.REQUESTTYPES.CREDIT;

                // Update formats
                if (transactionCardType.ToUpper() == "CREDIT")
                {
                    // CREDIT and DEBIT are shortened to CR and DB before the switch, so the short
                    // forms are what gets stored as CardType.
                    transactionCardType = "CR";
                }
                else if (transactionCardType.ToUpper() == "DEBIT")
                {
                    transactionCardType = "DB";
                }

                if (!string.IsNullOrEmpty(transactionCardType))
                {
                    switch (transactionCardType)
                    {
                        case "":
                        case "CREDIT":
                        case "DEBIT":
                        case "CR":
                        case "DB":
                        case "CARD":
                            // Card tenders keep their argument as CardType. The EBT cases change
                            // only the request type and leave CardType as the fresh request had
                            // it.
                            this.RenvoliaTransRequest.CardType = transactionCardType;
                            this.RenvoliaTransRequest.RequestType = RenvoliaTransRequest.REQUESTTYPES.CREDIT;
                            break;
                        case "EBT":
                            this.RenvoliaTransRequest.RequestType = RenvoliaTransRequest.REQUESTTYPES.EBT;
                            break;
                        case "EBTFOOD":
                            this.RenvoliaTransRequest.RequestType = RenvoliaTransRequest.REQUESTTYPES.EBT_FOOD;
                            break;
                        case "EBTCASH":
                            this.RenvoliaTransRequest.RequestType = RenvoliaTransRequest.REQUESTTYPES.EBT_CASH;
                            break;
                    }
                }

                // If processing as a credit (CardArgument == passed tender type [CARD, CR, CREDIT, DB, DEBIT] or CardArgument not passed and tender amount > 0)
                // Check minimum credit amount
                if (transactionCardType.ToUpper() == "CR" || transactionCardType.ToUpper() == "CREDIT")
                {
                    // MinimumCreditAmount is in cents and is compared with the absolute amount, so
                    // refunds are checked too. With a minimum of 500, a 3.00 tender (300) is
                    // refused with a message showing 5.00 in the current culture's currency
                    // format.
                    if (this.RenvoliaSettings.MinimumCreditAmount > Math.Abs(tenderAmount))
                    {
                        // This early return sends Res 105 and the message straight back. The
                        // action and amount are not set, no thread starts, and the Tender
                        // outParams log line is skipped.
                        outParams =
                            FormatExceptionResultBlock(
                                new Exception(
                                    $"Tender amount is less than minimum credit amount of {(Convert.ToDecimal(this.RenvoliaSettings.MinimumCreditAmount) / 100).ToString("C")}"));
                        return;
                    }
                }

                // Refunds always reach the host with a negative amount. A refund of 10.00 arrives
                // as 1000 and is sent as -1000, while an amount that is already negative is left
                // alone.
                if (isRefundTransation)
                {
                    this.RenvoliaTransRequest.ActionType = RenvoliaTransRequest.ACTIONTYPES.REFUND;
                    if (tenderAmount > 0)
                    {
                        tenderAmount = -tenderAmount;
                    }
                }
                else
                {
                    this.RenvoliaTransRequest.ActionType = RenvoliaTransRequest.ACTIONTYPES.PURCHASE;
                }

                // Environment
                this.RenvoliaTransRequest.Cashier = this.CashierId;
                // The location and register ids come from settings, where local INI values
                // override the main XML file.
                this.RenvoliaTransRequest.Location = this.RenvoliaSettings.LocationId;
                this.RenvoliaTransRequest.Register = this.RenvoliaSettings.RegisterId;

                // Amount
                this.RenvoliaTransRequest.Amount = tenderAmount;

                // The worker is a foreground thread, so the process does not end while it runs. It
                // owns the host exchange so that Tender can return at once, as the interface
                // requires.
                Thread thread = new Thread(ProcessRenvoliaSemiIntegratedTransaction)
                {
                    Name = kThreadName
                };
                // SynchronizationContext.Current is captured on the POS calling thread, so the
                // worker can post TenderCompletion back to that thread. The settings timeout and
                // the POS ContextID travel in the same CompletionContext.
                thread.Start(new CompletionContext(SynchronizationContext.Current, this.RenvoliaSettings.Timeout, TenderCompletion, contextID));
                // The wait message is shown after the thread starts. An exception from this call
                // therefore yields Res 105 even though the worker is already running.
                DisplayMessage(Resources.MESSAGE_PLEASE_WAIT);

                outParamBlock.AddParameter("Res", "0");
                // Timeout tells the POS how long to wait for TenderCompletion. The worker treats
                // the same value as seconds and adds five to it for its own deadline.
                outParamBlock.AddParameter("Timeout", this.RenvoliaSettings.Timeout);
            }
            catch (Exception ex)
            {
                FormatExceptionResultBlock(ex, outParamBlock);
            }
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("Tender outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called after a tender portion has 
        /// been selected (e.g. after Change, a payment mode key etc.). 
        /// This function allows the plugin to accomplish certain tasks after the 
        /// payment information has been entered.
        /// </summary>
        public void AfterTender(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("AfterTender inParams: {0}", inParams));
            // Hands back the block that TenderCompletion already sent, then starts a new empty one
            // so the next tender begins clean. If it runs before the worker has finished, it
            // returns whatever the block holds at that moment.
            outParams = _paymentDetails.FormatParametersToString();
            Log.LogInformation(String.Format("AfterTender outParams: {0}", outParams));
            _paymentDetails = new ParameterBlock();
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// Handles the event plugin item sold. This event is triggered by the PluginItemSold interface. 
        /// </summary>
        public void PrepaidActivation(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("PrepaidActivation inParams: {0}", inParams));
            try
            {
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                string cardType = inParamBlock["CardArgument"];
                string barcode = inParamBlock["InputBuffer"];
                string contextID = inParamBlock["ContextID"];
                // The worker only posts PluginPrepaidItemSold back to the captured context. The
                // POS gets Res 0 immediately, and the item is added later on that context's
                // thread.
                Thread thread = new Thread(AsyncResponse)
                {
                    Name = kThreadName
                };
                // The CompletionContext carries 10 as its timeout and an empty ContextID.
                // PluginPrepaidItemSold does not read its context argument.
                thread.Start(new CompletionContext(SynchronizationContext.Current, 10, PluginPrepaidItemSold, ""));

                ParameterBlock outParamBlock = new ParameterBlock();

                outParamBlock["Res"] = "0";
                outParams = outParamBlock.FormatParametersToString();
            }
            catch (Exception ex)
            {
                outParams = FormatExceptionResultBlock(ex);
            }
            Log.LogInformation(String.Format("PrepaidActivation outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called periodically while the cashier is at the sign-in 
        /// screen, to check for magnetic card swipe or RFID tag read.
        /// </summary>
        public void GenericFunction(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("GenericFunction inParams: {0}", inParams));
            try
            {
                ParameterBlock inParamBlock = ParameterBlock.ParseParameters(inParams);
                string inputBuffer = inParamBlock["InputBuffer"];
                string cardType = inParamBlock["CardArgument"];
                string contextID = inParamBlock["ContextID"];

                POSPlugin.ParameterBlock outParamBlock = new POSPlugin.ParameterBlock();
                // Answers at once with Res 0 and Async false; no thread is started and no state
                // changes.
                outParamBlock.AddParameter("Res", "0");
                outParamBlock.AddParameter("Async", false);
                outParams = outParamBlock.FormatParametersToString();
            }
            catch (Exception ex)
            {
                outParams = FormatExceptionResultBlock(ex);
            }
            Log.LogInformation(String.Format("GenericFunction outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called periodically while the cashier is at the sign-in 
        /// screen, to check for magnetic card swipe or RFID tag read.
        /// </summary>
        public void IsExposeMSRReader(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("IsExposeMSRReader inParams: {0}", inParams));
            ParameterBlock outParamBlock = new ParameterBlock();

            // Always poll
            outParamBlock["Res"] = "4";

            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("IsExposeMSRReader outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when the cashier selects customer or daily rewards 
        /// card entry (keyboard or swipe). 
        /// </summary>
        public void ReadCard(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("ReadCard inParams: {0}", inParams));

            // Send no card reader error response
            ParameterBlock outParamBlock = new ParameterBlock();
            // Every read request is refused with Res 105 and a fixed description, with no card
            // reading attempted.
            outParamBlock["Res"] = "105";
            outParamBlock["ResDesc"] = "No card reader.";
            outParams = outParamBlock.FormatParametersToString();

            Log.LogInformation(String.Format("ReadCard outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_4_1_2 interface definition.
        /// This function is called when the POS print.
        /// </summary>
        public void Print(string inParams, out string outParams)
        {
            Log.LogInformation(String.Format("Print inParams: {0}", inParams));

            ParameterBlock outParamBlock = new ParameterBlock();
            outParamBlock["Res"] = "0";
            outParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("Print outParams: {0}", outParams));
        }

        /// <summary>
        /// Part of IPOSTransactionExtension_5_0_5 interface definition.
        /// This function is called when an electronic signature is required
        /// </summary>
        public void SignatureCapture(string InParams, out string OutParams)
        {
            Log.LogInformation(String.Format("SignatureCapture inParams: {0}", InParams));

            ParameterBlock outParamBlock = new ParameterBlock();
            // Signature capture is always refused with Res 110. Whether the host asked for a
            // signature reaches the POS instead as PromptForSignature in the tender result.
            outParamBlock["Res"] = "110";
            outParamBlock["ResDesc"] = "Signature capture not supported";

            OutParams = outParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("SignatureCapture outParams: {0}", OutParams));
        }

        #region Private methods ===========================================================================================
        /// <summary>
        /// Reset the transaction
        /// </summary>
        private void ResetTransaction()
        {
            // Clears everything tied to one sale. Cashier data, settings, LastItemID,
            // LastDiscountItemID and InDiscount are left untouched.
            TransactionNumber = 0;
            _paymentDetails = new ParameterBlock();
            _renvoliaReceipt_Customer = string.Empty;
            _renvoliaReceipt_Merchant = string.Empty;
            _renvoliaReceipt_MerchantCopyRequired = false;

            // A new request means refund mode, ids, card type and amount from the previous sale
            // cannot carry into the next one.
            RenvoliaTransRequest = new RenvoliaTransRequest();
        }

        /// <summary>
        /// Posts the completion callback to the synchronization context
        /// </summary>
        private void AsyncResponse(object inCompletionContext)
        {
            // Runs on a worker thread but does no work of its own. It stamps the start time and
            // posts the callback to the captured context, whose thread then runs it.
            CompletionContext completionContext = (CompletionContext)inCompletionContext;
            completionContext.StartTime = DateTime.Now;
            completionContext.SyncContext.Post(completionContext.Callback, completionContext);
        }

        private const string kThreadName = "AsyncThread";

        // Read semi-integrated transaction results
        private void ProcessRenvoliaSemiIntegratedTransaction(object inCompletionContext)
        {
            // Runs on the thread started by Tender. Everything it learns goes into _paymentDetails
            // and the receipt fields, which TenderCompletion reads after the post at the end.
            CompletionContext completionContext = (CompletionContext)inCompletionContext;
            completionContext.StartTime = DateTime.Now;
            // The request XML is captured once, before any network work. Later changes to
            // RenvoliaTransRequest, for example ResetTransaction from EndTransaction, do not alter
            // what is sent.
            string renvoliaTransRequest = this.RenvoliaTransRequest.Xml;

            // With a Timeout of 60, the read loop gives up 65 seconds after the worker starts.
            DateTime timeoutTime = DateTime.Now.AddSeconds(this.RenvoliaSettings.Timeout + 5); // Add 5 seconds for communications overhead
            string receivedMessage = string.Empty;
            bool responseComplete = false;
            bool hasException = false;
            try
            {
                // Set before connecting, so a connect that fails still counts as in progress until
                // the catch handlers finish. It is cleared just before the completion is posted.
                _processingRenvoliaTransaction = true;
                // The TcpClient constructor connects at once. A refused or unreachable host throws
                // SocketException, which the catch below turns into a communication error.
                using (TcpClient client = new TcpClient(this.RenvoliaSettings.HostIpAddress, this.RenvoliaSettings.HostPort))
                {
                    // The 50 ms receive timeout turns the read loop into polling. Each timed-out
                    // Receive throws, the inner catch swallows it, and the loop checks the
                    // deadline again.
                    client.ReceiveTimeout = 50; // Incremental receipt timeout

                    // Send transaction data
                    client.Client.Send(Encoding.UTF8.GetBytes(renvoliaTransRequest));

                    // Get result data
                    while (!responseComplete && DateTime.Now < timeoutTime)
                    {
                        try
                        {
                            var buffer = new byte[1024];
                            // Each pass reads at most 1024 bytes, so a reply arrives over as many
                            // passes as it needs.
                            int res = client.Client.Receive(buffer, buffer.Length, SocketFlags.None);
                            if (res == 0)
                            {
                                // Zero bytes means the host closed the connection. The loop ends,
                                // and unless the reply was already complete, the result becomes
                                // Res 105 below.
                                break;
                            }
                            if (res > 0)
                            {
                                var ms = new MemoryStream();
                                ms.Write(buffer, 0, res);
                                // Each chunk is decoded on its own and appended to the text that
                                // is tested for the closing tag.
                                receivedMessage = receivedMessage + Encoding.UTF8.GetString(ms.ToArray());
                            }

                            // The reply counts as complete only when the accumulated text ends
                            // with </TRANS>, in any letter case. Trailing whitespace or anything
                            // after the tag keeps the loop reading until the deadline.
                            if (receivedMessage.EndsWith("</TRANS>", StringComparison.InvariantCultureIgnoreCase))
                            {
                                responseComplete = true;
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (SocketException ex)
            {
                // Connection and socket failures end as Res 105 with the communication error text.
                // Any other exception ends as Res 104 with its own message. Both skip parsing.
                Log.LogInformation("ProcessRenvoliaTransaction SocketException: " + ex.ToString());

                // Socket returning unknown or connection error, Function not supported
                _paymentDetails.AddParameter("Res", "105");
                _paymentDetails.AddParameter("ResDesc", Resources.MESSAGE_RENVOLIA_COMMUNICATION_ERROR);
                hasException = true;
            }
            catch (Exception ex)
            {
                Log.LogInformation("ProcessRenvoliaTransaction Exception: " + ex.ToString());

                // Socket returning unknown or connection error, Transaction error
                _paymentDetails.AddParameter("Res", "104");
                _paymentDetails.AddParameter("ResDesc", ex.Message);
                hasException = true;
            }

            // There are three outcomes. A complete reply is parsed here. A loop that ran out of
            // time or saw a closed connection falls to the else branch. An exception has already
            // filled the result.
            if (!hasException && responseComplete)
            {
                bool tenderSuccess = false;
                // Parsing starts from an empty result block, so nothing from an earlier tender
                // mixes into this one.
                _paymentDetails = new ParameterBlock();
                try
                {
                    // Load Transaction Response data
                    XmlDocument doc = new XmlDocument();
                    // A null XmlResolver keeps LoadXml from fetching external DTDs or entities
                    // referenced in the reply.
                    doc.XmlResolver = null;
                    // The root TRANS element has to be the document's first child node. A leading
                    // XML declaration or comment would make that node something else, the element
                    // lookups below would fail, and the catch would report Res 105.
                    doc.LoadXml(receivedMessage);

                    // Assume single TRANS node
                    XmlNode node = doc.ChildNodes[0];

                    // Parse response code
                    switch (node["TransRespCode"].InnerText)
                    {
                        // Only code 0 sets Res 1 and goes on to read amounts. Every other code
                        // maps to a failure Res, carrying the host's TransRespMsg as ResDesc
                        // except for code 9. Codes not listed fall to Res 105.
                        case "0": // Tender is approved
                            tenderSuccess = true;
                            _paymentDetails.AddParameter("Res", "1");
                            break;
                        case "9":// POS: Empty response string / timeout
                            _paymentDetails.AddParameter("Res", "106");
                            break;
                        case "26":// Transaction was cancelled by Cashier or customer
                            _paymentDetails.AddParameter("Res", "105");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        case "114": // Transaction Type 02 (Only) not supported for selected card
                            _paymentDetails.AddParameter("Res", "105");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        case "300":// Communication failure at Provider
                            _paymentDetails.AddParameter("Res", "102");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        case "303":// Transactions Not Approved (Could be any error, operation did not complete)
                            _paymentDetails.AddParameter("Res", "103");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        case "304":// Declined due to lack of funds for debit cards
                            _paymentDetails.AddParameter("Res", "107");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        case "305":// Transactions Not Approved due to time out
                            _paymentDetails.AddParameter("Res", "106");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                        default:// Transactions Not Approved generic text
                            _paymentDetails.AddParameter("Res", "105");
                            _paymentDetails.AddParameter("ResDesc", node["TransRespMsg"].InnerText);
                            break;
                    }

                    // Parse tender success attributes
                    if (tenderSuccess)
                    {
                        // Compute separate elements of transaction amounts
                        int approvedAmount = 0;
                        // A value that does not parse as an int leaves it at 0 and is only logged,
                        // so the tender continues with a zero component. Missing ProcessedAmount,
                        // TipAmt or SurCharge elements throw instead and the tender is reported as failed.
                        if (!int.TryParse(node["ProcessedAmount"].InnerText, out approvedAmount))
                        {
                            Log.LogError(string.Format("Error processing ProcessedAmount ({0})", node["ProcessedAmount"].InnerText));
                        }
                        // Like ProcessedAmount, the tip and surcharge are in integer cents. Each
                        // one is divided by 100 only when it is formatted for the POS.
                        int tipAmount = 0;
                        if (!int.TryParse(node["TipAmt"].InnerText, out tipAmount))
                        {
                            Log.LogError(string.Format("Error processing Tip Amount ({0})", node["TipAmt"].InnerText));
                        }
                        int surcharge = 0;
                        if (!int.TryParse(node["SurCharge"].InnerText, out surcharge))
                        {
                            Log.LogError(string.Format("Error processing Surcharge Amount ({0})", node["SurCharge"].InnerText));
                        }
                        int donationAmount = 0;
                        // Donation is optional. A missing or empty element leaves it at 0 without
                        // logging, while a value that does not parse is logged and also leaves it
                        // at 0.
                        if (node["Donation"] != null && !string.IsNullOrEmpty(node["Donation"].InnerText) && !int.TryParse(node["Donation"].InnerText, out donationAmount))
                        {
                            Log.LogError(string.Format("Error processing Donation Amount ({0})", node["Donation"].InnerText));
                        }

                        // ProcessedAmount is treated as including tip, surcharge and donation,
                        // which are subtracted here. With ProcessedAmount 2500, tip 300, surcharge
                        // 0 and donation 100, approvedAmount becomes 2100.
                        approvedAmount = approvedAmount - donationAmount - tipAmount - surcharge;

                        Log.LogInformation(string.Format("Received Values: Approved {0}, Tip {1}, Surcharge {2}, Donation {3}", new object[] { approvedAmount, tipAmount, surcharge, donationAmount }));

                        // With DonationAsTip set, a positive surcharge and a positive donation are
                        // folded into the tip, so in the example the tip becomes 400. Without it,
                        // both stay subtracted from the approved amount and appear in no other
                        // parameter.
                        if (this.RenvoliaSettings.DonationAsTip)
                        {
                            if (surcharge > 0)
                            {
                                Log.LogInformation(string.Format("Surcharge Amount assigned to Tip ({0})", surcharge));
                                tipAmount = tipAmount + surcharge;
                            }
                            if (donationAmount > 0)
                            {
                                Log.LogInformation(string.Format("Donation Amount assigned to Tip ({0})", donationAmount));
                                tipAmount = tipAmount + donationAmount;
                            }
                        }

                        // A separate tip line is sent only when tips are not overtender, the tip
                        // is positive and a tip PLU is configured. TipAmount is formatted with N2
                        // in the current culture, so under en-US 400 becomes 4.00 and 123456
                        // becomes 1,234.56.
                        if (!this.RenvoliaSettings.TipAsOvertender && tipAmount > 0 && !string.IsNullOrEmpty(this.RenvoliaSettings.TipPLUNumber))
                        {
                            Log.LogInformation(string.Format("Setting Tip Amount = {0} (Tip as Overtender = {1}, Tip PLU = {2}, Tip Amount = {3})", new object[] { (Convert.ToDecimal(tipAmount) / 100).ToString("N2"), this.RenvoliaSettings.TipAsOvertender, this.RenvoliaSettings.TipPLUNumber, tipAmount }));
                            _paymentDetails.AddParameter("TipPLUNumber", this.RenvoliaSettings.TipPLUNumber);
                            _paymentDetails.AddParameter("TipAmount", (Convert.ToDecimal(tipAmount) / 100).ToString("N2"));
                            _paymentDetails.AddParameter("TipFunction", this.RenvoliaSettings.TipFunctionNumber);
                        }

                        Log.LogInformation(string.Format("Tip as Overtender = {0}, Tip PLU = {1}, Tip Amount = {2})", this.RenvoliaSettings.TipAsOvertender, this.RenvoliaSettings.TipPLUNumber, tipAmount));

                        // If tip-as-tender or tip PLU is not assigned then add any tip to the respective overtender amount
                        if (this.RenvoliaSettings.TipAsOvertender || string.IsNullOrEmpty(this.RenvoliaSettings.TipPLUNumber) && tipAmount > 0)
                        {
                            // && binds tighter than ||, so the tip joins the approved amount
                            // whenever TipAsOvertender is set, or when no tip PLU exists and the
                            // tip is positive. In the example, 2100 + 400 gives ApprovedAmount
                            // 25.00; otherwise it stays 21.00 and the tip goes out on the PLU
                            // line.
                            Log.LogInformation("Setting Approved Amount = " + (Convert.ToDecimal(approvedAmount + tipAmount) / 100).ToString("N2"));
                            _paymentDetails.AddParameter("ApprovedAmount", (Convert.ToDecimal(approvedAmount + tipAmount) / 100).ToString("N2"));
                        }
                        else
                        {
                            Log.LogInformation("Setting Approved Amount = " + (Convert.ToDecimal(approvedAmount) / 100).ToString("N2"));
                            _paymentDetails.AddParameter("ApprovedAmount", (Convert.ToDecimal(approvedAmount) / 100).ToString("N2"));
                        }

                        // Assign remaining result details
                        _paymentDetails.AddParameter("AuthNumber", node["ProviderTransID"]?.InnerText);
                        // The ?. lookups let these elements be absent, in which case a null value
                        // is added under that key.
                        _paymentDetails.AddParameter("Bank", node["EmvName"]?.InnerText);
                        _paymentDetails.AddParameter("CardNumber", node["CardNo"]?.InnerText);
                        // CardCodePT is mapped to a POS tender function number. A missing element
                        // becomes an empty string and gets the default value.
                        _paymentDetails.AddParameter("Function", ParseCardTypeToFunction(node["CardCodePT"]?.InnerText ?? string.Empty));
                        _paymentDetails.AddParameter("Name", node["CustomerName"]?.InnerText);
                        // PromptForSignature accepts only "true" in any case, while the
                        // merchant-copy flag below also accepts "1". A reply of 1 therefore sets
                        // the copy flag without asking for a signature.
                        _paymentDetails.AddParameter("PromptForSignature", "true".Equals(node["SignatureReq"]?.InnerText, StringComparison.InvariantCultureIgnoreCase));
                        _paymentDetails.AddParameter("CashierID", this.CashierId);
                        _paymentDetails.AddParameter("CashierName", this.CashierName);
                        _paymentDetails.AddParameter("CashierNumb", this.CashierNumber);

                        // Get merchant receipt copy flag - Flag is set if signature required
                        if (node["SignatureReq"] != null)
                        {
                            // This flag becomes the merchant receipt's AlwaysPrint in
                            // TenderCompletion.
                            _renvoliaReceipt_MerchantCopyRequired = node["SignatureReq"].InnerText == "1" || node["SignatureReq"].InnerText.ToUpper() == "TRUE";
                        }
                    }

                    // Get receipts (if any)
                    if (node["CustomerReceipt"] != null)
                    {
                        // Receipts are read whatever the response code, so declined or cancelled
                        // tenders still print any receipt the host sent back.
                        _renvoliaReceipt_Customer = node["CustomerReceipt"].InnerText;
                    }
                    if (node["MerchantReceipt"] != null)
                    {
                        _renvoliaReceipt_Merchant = node["MerchantReceipt"].InnerText;
                    }

                }
                catch (Exception ex)
                {

                    // Any exception during parsing overwrites Res with 105 and a generic failure
                    // text. Parameters added before the error stay in the block, so a partly
                    // filled success result can reach the POS with this Res.
                    Log.LogInformation(string.Format("ProcessRenvoliaTransaction exception: {0}", ex.ToString()));
                    _paymentDetails["Res"] = "105";
                    _paymentDetails["ResDesc"] = Resources.MESSAGE_TRANSACTION_FAILED;
                }
            }
            else if (!hasException)
            {
                // The deadline test separates a client-side timeout (Res 106) from a connection
                // the host closed early without a complete reply (Res 105).
                if (DateTime.Now > timeoutTime)
                {
                    // Transaction timed out at the client side
                    _paymentDetails.AddParameter("Res", "106");
                    _paymentDetails.AddParameter("ResDesc", Resources.MESSAGE_TRANSACTION_TIMED_OUT);
                }
                else
                {
                    // Unknown response
                    _paymentDetails.AddParameter("Res", "105");
                    _paymentDetails.AddParameter("ResDesc", Resources.MESSAGE_TRANSACTION_FAILED);
                }
            }

            // Cleared before posting, so by the time TenderCompletion runs, CancelSale and
            // AbortAsyncOperation no longer refuse.
            _processingRenvoliaTransaction = false;
            // Post queues TenderCompletion on the context captured in Tender and returns at once;
            // this thread does not wait for it and ends here.
            completionContext.SyncContext.Post(completionContext.Callback, completionContext);
        }

        /// <summary>
        /// Returns a block with Res = 105 and ResDesc = inException.Message
        /// </summary>
        private string FormatExceptionResultBlock(Exception inException)
        {
            // Shared by every handler that answers with a failure. The POS sees Res 105 plus the
            // exception message, and the full exception goes to the log.
            ParameterBlock outParamBlock = new ParameterBlock();
            FormatExceptionResultBlock(inException, outParamBlock);
            return outParamBlock.FormatParametersToString();
        }

        /// <summary>
        /// Sets inOutBlock with Res = 105 and ResDesc = inException.Message
        /// </summary>
        private void FormatExceptionResultBlock(Exception inExecption,
            ParameterBlock inOutBlock)
        {
            // The log gets the whole exception with its stack trace, while the POS only ever sees
            // Message.
            Log.LogInformation(String.Format("An exception occurs: {0}",
                                     inExecption.ToString()));
            inOutBlock["Res"] = "105";
            inOutBlock["ResDesc"] = inExecption.Message;
        }

        /// <summary>
        /// Shows message on head display
        /// </summary>
        private void DisplayMessage(string inMessage)
        {
            string inParams, outParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            // Sends the text as a standard message to both destinations; the POS reply is only
            // logged and never checked.
            inParamBlock["PluginName"] = kClassName;
            inParamBlock.AddParameter("MessageType", (int)ParameterBlock.MessageType.Standard);
            inParamBlock.AddParameter("Destination", (int)ParameterBlock.Destination.Both);
            inParamBlock.AddParameter("Message", inMessage);
            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("DisplayMessage inParams: {0}", inParams));

            // Needs POS from Open. Tender calls this on the POS thread right after starting the
            // worker, and the settings loader and saver call it to report file errors.
            POS.DisplayMessage(inParams, out outParams);

            Log.LogInformation(String.Format("DisplayMessage outParams: {0}", outParams));
        }

        private void Prompt()
        {
            string inParams, outParams;
            ParameterBlock inParamBlock = new ParameterBlock();
            ParameterBlock.InputType inputType = ParameterBlock.InputType.Keyboard;

            // Requests keyboard input with a logical prompt type and Min 4 and Max 10 passed as
            // given. The reply is only logged and nothing is read from it.
            inParamBlock.AddParameter("Message", "Please enter you name");
            inParamBlock.AddParameter("PromptType", (int)ParameterBlock.PromptType.Logical);
            inParamBlock.AddParameter("Min", 4 );
            inParamBlock.AddParameter("Max", 10 );
            inParamBlock["PluginName"] = kClassName;
            inParamBlock.AddParameter("InputType", (int)inputType);

            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("Prompt inParams: {0}", inParams));

            POS.Prompt(inParams, out outParams);

            Log.LogInformation(String.Format("Prompt outParams: {0}", outParams));
        }

        private void PromptList()
        {
            ParameterBlock item;
            string column1;
            string column2;

            string items = "";
            // Builds three rows, each a two-column block with fixed text and a currency amount
            // formatted in the current culture: 1.39, 2.39 and 3.39.
            for (int nItem = 1; nItem <= 3; nItem++)
            {
                item = new ParameterBlock();
                column1 = string.Format("Column{0}", 1);
                item[column1] = "Bla bla";
                column2 = string.Format("Column{0}", 2);
                item[column2] = (nItem + 0.39).ToString("C");
                items += item.FormatParametersToString();
            }

            ParameterBlock listProperties = new ParameterBlock();
            listProperties["PluginName"] = kClassName;
            listProperties.AddParameter("ColumnCount", 2);

            string listTitle1 = string.Format("ListTitle{0}", 1);
            listProperties[listTitle1] = "Description";
            string listTitle2 = string.Format("ListTitle{0}", 2);
            listProperties[listTitle2] = "Amount";
            // The header block with column count and titles is placed in front of the concatenated
            // row blocks, so the POS receives one string.
            items = listProperties.FormatParametersToString() + items;

            Log.LogInformation(String.Format("PromptList inParams: {0}", items));

            string userResponse = "";
            // The operator's choice comes back in userResponse and is only logged.
            POS.PromptList(items, ref userResponse);

            Log.LogInformation(String.Format("PromptList outParams: {0}", userResponse));
        }

        private enum DiscountType { Coupon, Percent, Amount, Global }

        /// <summary>
        /// Sends a prepared discount block to the POS and returns true only when the reply's Res is
        /// "0". outItemID gets the reply's ItemID either way, and callers keep it only on success.
        /// </summary>
        public bool SendDiscount(string inParams, out string outItemID)
        {
            Log.LogInformation(String.Format("Discount inParams: {0}", inParams));
            string outParams;

            POS.Discount(inParams, out outParams);

            Log.LogInformation(String.Format("Discount outParams: {0}", outParams));
            ParameterBlock outParamBlock = ParameterBlock.ParseParameters(outParams);
            outItemID = outParamBlock["ItemID"];
            return outParamBlock["Res"] == "0";
        }

        /// <summary>
        /// Remove a pluginItemSold
        /// </summary>
        public void RemoveDiscount(string inPOSItemID)
        {
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock["PluginName"] = kClassName;
            inParamBlock.AddParameter("ItemID", inPOSItemID);
            string inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("RemoveDiscount inParams: {0}", inParams));

            string outParams;
            POS.RemoveDiscount(inParams, out outParams);
            Log.LogInformation(String.Format("RemoveDiscount outParams: {0}", outParams));

            ParameterBlock outParamBlock = ParameterBlock.ParseParameters(outParams);
            // A failed removal is only logged, and the caller gets no result to act on.
            if (outParamBlock["Res"] != "0")
            {
                Log.LogError("Error removing discount");
            }
        }

        /// <summary>
        /// Posted to the POS thread by PrepaidActivation's worker. It adds an item through
        /// PluginItemSold with fixed values and ignores its context argument.
        /// </summary>
        private void PluginPrepaidItemSold(object inCompletionContext)
        {
            string inParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock.AddParameter("ItemRecordType",  1 );
            inParamBlock.AddParameter("ItemNumb", "00000000001001");
            inParamBlock.AddParameter("Price", 25);
            inParamBlock.AddParameter("ItemRecordType", 8);
            inParamBlock.AddParameter("ItemContextID", "Bla bla");

            inParamBlock["PluginName"] = kClassName;
            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("PluginItemSold inParams: {0}", inParams));

            string outParams;
            POS.PluginItemSold(inParams, out outParams);
            Log.LogInformation(String.Format("PluginItemSold outParams: {0}", outParams));
        }

        /// <summary>
        /// Makes the same PluginItemSold call as PluginPrepaidItemSold, with a single
        /// ItemRecordType entry.
        /// </summary>
        private void PluginItemSold(object inCompletionContext)
        {
            string inParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock.AddParameter("ItemRecordType", 1);
            inParamBlock.AddParameter("ItemNumb", "00000000001001");
            inParamBlock.AddParameter("Price", 25);
            inParamBlock.AddParameter("ItemContextID", "Bla bla");

            inParamBlock["PluginName"] = kClassName;
            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("PluginItemSold inParams: {0}", inParams));

            string outParams;
            POS.PluginItemSold(inParams, out outParams);
            Log.LogInformation(String.Format("PluginItemSold outParams: {0}", outParams));
        }

        /// <summary>
        /// Runs on the context captured in Tender after the worker posts it. It prints the customer
        /// receipt, then the merchant receipt, then reports the stored tender result, so the
        /// receipts reach the POS before TenderCompletion.
        /// </summary>
        private void TenderCompletion(object inCompletionContext)
        {
            // A receipt that is empty or only whitespace is not sent to the POS at all.
            if (!string.IsNullOrEmpty(_renvoliaReceipt_Customer.Trim()))
            {
                Receipt receiptCustomer = new Receipt(kClassName, ReceiptType.Customer, 42);
                // Lines are split on CRLF only, and empty entries are kept, so blank lines in the
                // host's receipt print as blank lines.
                foreach (string receiptLine in _renvoliaReceipt_Customer.Split(new string[] { "\r\n" }, StringSplitOptions.None))
                {
                    receiptCustomer.AddLine(receiptLine);
                }
                string receiptInParams = receiptCustomer.ToString();
                string receiptOutParams = string.Empty;

                Log.LogInformation(String.Format("Customer Receipt receiptInParams: {0}", receiptInParams));
                POS.Receipt(receiptInParams, ref receiptOutParams);
                Log.LogInformation(String.Format("Customer Receipt receiptOutParams: {0}", receiptOutParams));
            }

            if (!string.IsNullOrEmpty(_renvoliaReceipt_Merchant.Trim()))
            {
                Receipt receiptMerchant = new Receipt(kClassName, ReceiptType.Merchant, 42);
                receiptMerchant.AlwaysPrint = _renvoliaReceipt_MerchantCopyRequired;
                foreach (string receiptLine in _renvoliaReceipt_Merchant.Split(new string[] { "\r\n" }, StringSplitOptions.None))
                {
                    receiptMerchant.AddLine(receiptLine);
                }
                string receiptInParams = receiptMerchant.ToString();
                string receiptOutParams = string.Empty;

                Log.LogInformation(String.Format("Merchant Receipt receiptInParams: {0}", receiptInParams));
                POS.Receipt(receiptInParams, ref receiptOutParams);
                Log.LogInformation(String.Format("Merchant Receipt receiptOutParams: {0}", receiptOutParams));
            }

            string inParams;
            // inParams is formatted before PluginName is added, so only the string passed by ref
            // as outParams carries PluginName.
            inParams = _paymentDetails.FormatParametersToString();
            Log.LogInformation(String.Format("TenderCompletion inParams: {0}", inParams));

            _paymentDetails["PluginName"] = kClassName;

            string outParams = _paymentDetails.FormatParametersToString();
            // The block is not cleared here. AfterTender returns it again and only then replaces
            // it.
            POS.TenderCompletion(inParams, ref outParams);
            Log.LogInformation(String.Format("TenderCompletion outParams: {0}", outParams));
        }

        /// <summary>
        /// Reports Res 0 together with the ContextID carried in the completion context, then logs
        /// the POS reply.
        /// </summary>
        private void GenericFunctionCompletion(object inCompletionContext)
        {
            string inParams,outParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock["PluginName"] = kClassName;
            inParamBlock["Res"] = "0";
            CompletionContext completionContext = (CompletionContext)inCompletionContext;
            inParamBlock["ContextID"] = completionContext.ContextID;
            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("GenericFunctionCompletion inParams: {0}", inParams));

            POS.GenericFunctionCompletion(inParams, out outParams);

            Log.LogInformation(String.Format("GenericFunctionCompletion outParams: {0}",
                      outParams));
        }

        /// <summary>
        /// Reports a loyalty card read with a fixed card number and loyalty type, then logs the POS
        /// reply.
        /// </summary>
        private void ReadCompletionCompletion(object inCompletionContext)
        {
            string inParams, outParams;
            ParameterBlock inParamBlock = new ParameterBlock();
            inParamBlock["PluginName"] = kClassName;
            inParamBlock.AddParameter("CardType", (int)ParameterBlock.CardType.Loyalty);
            inParamBlock["CardNumber"] = "1234567890";
            inParamBlock["LoyaltyType"] = "1";

            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("ReadCardCompletion inParams: {0}", inParams));

            POS.ReadCardCompletion(inParams, out outParams);

            Log.LogInformation(String.Format("ReadCardCompletion outParams: {0}", outParams));
        }

        /// <summary>
        /// Overload of the public AbortAsyncOperation. Instead of answering the POS, it calls into
        /// it and sends only PluginName.
        /// </summary>
        private void AbortAsyncOperation(object inCompletionContext)
        {
            string inParams, outParams;
            ParameterBlock inParamBlock = new ParameterBlock();
            inParamBlock["PluginName"] = kClassName;

            inParams = inParamBlock.FormatParametersToString();
            Log.LogInformation(String.Format("AbortAsyncOperation inParams: {0}", inParams));

            POS.AbortAsyncOperation(inParams, out outParams);

            Log.LogInformation(String.Format("AbortAsyncOperation outParams: {0}", outParams));
        }

        private void GlobalDiscountFromthread(object inCompletionContext)
        {
            string inParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock["PluginName"] = kClassName;
            inParamBlock.AddParameter("Taxes", "1111");
            inParamBlock.AddParameter("DiscountAmount", 3.33);
            inParamBlock.AddParameter("Desc", "Global discount");
            inParams = inParamBlock.FormatParametersToString();

            // InDiscount surrounds SendDiscount so that ItemSold does not take the discount line
            // as LastItemID. A successful send records the new discount's item id for
            // RemoveItemDiscountFromthread.
            InDiscount = true;
            string outItemID;
            if (SendDiscount(inParams, out outItemID))
            {
                LastDiscountItemID = outItemID;
            }
            InDiscount = false;
        }

        private void ItmeDiscountFromthread(object inCompletionContext)
        {
            string inParams;
            ParameterBlock inParamBlock = new ParameterBlock();

            inParamBlock["PluginName"] = kClassName;
            // Discounts the item that ItemSold last recorded; that is empty until a sale has
            // reported one.
            inParamBlock.AddParameter("ItemID", LastItemID);
            inParamBlock.AddParameter("DiscountAmount", 1.11);

            inParams = inParamBlock.FormatParametersToString();

            InDiscount = true;
            string outItemID;
            if (SendDiscount(inParams, out outItemID))
            {
                LastDiscountItemID = outItemID;
            }
            InDiscount = false;
        }

        private void RemoveItemDiscountFromthread(object inCompletionContext)
        {
            // Removes the discount recorded by the last successful SendDiscount.
            RemoveDiscount(LastDiscountItemID);
        }

        #endregion Private methods

        #region Private helper methods
        /// <summary>
        /// Key names written by SaveLocalRenvoliaSettings. LoadRenvoliaSettingsLocal matches the
        /// same literal texts in its switch, so renaming a key means changing both places.
        /// </summary>
        private const string SETTING_HOSTIPADDRESS = "HostIpAddress";
        private const string SETTING_HOSTPORT = "HostPort";
        private const string SETTING_TIMEOUT = "Timeout";
        private const string SETTING_LOCATIONID = "LocationId";
        private const string SETTING_REGISTERID = "RegisterId";
        private const string SETTING_MINIMUMCREDIT = "MinimumCredit";

        /// <summary>
        /// Reads the main XML file first and the local INI section second, so local values win.
        /// Both steps always run, and the result is false if either one reports failure.
        /// </summary>
        private bool LoadRenvoliaSettings()
        {
            bool loadSuccess = true;

            // Load global settings with POSSetup
            if (!LoadRenvoliaSettingsGlobal())
            {
                loadSuccess = false;
            }

            // Load local settings with POS configuration
            if (!LoadRenvoliaSettingsLocal())
            {
                loadSuccess = false;
            }

            return loadSuccess;
        }

        private bool LoadRenvoliaSettingsGlobal()
        {
            bool loadSuccess = true;
            Log.LogInformation("Loading global settings from " + this.MainIniFile);
            // A missing file, or a file that cannot be read or assigned as settings XML, returns
            // false, and the settings keep whatever values they had.
            if (File.Exists(this.MainIniFile))
            {
                try
                {
                    string mainIniFile = File.ReadAllText(this.MainIniFile);
                    this.RenvoliaSettings.Xml = mainIniFile;
                }
                catch (Exception ex)
                {
                    // The error also goes to the POS display, which needs POS set by Open.
                    DisplayMessage("Renvolia Plug-in settings corrupt or invalid");
                    Log.LogInformation(string.Format("Renvolia Settings Exception: {0}", ex.ToString()));
                    loadSuccess = false;
                }
            }
            else
            {
                // Settings file is not found
                Log.LogInformation(string.Format("Renvolia Settings file not found ({0})", this.MainIniFile));
                loadSuccess = false;
            }
            return loadSuccess;
        }

        private bool LoadRenvoliaSettingsLocal()
        {
            bool loadSuccess = true;
            Log.LogInformation("Loading local settings from " + this.LocalIniFile);
            // A missing local file, or one without the section, still returns true and leaves the
            // global values in place.
            if (File.Exists(this.LocalIniFile))
            {
                List<string> localIniContents = new List<string>(File.ReadAllLines(this.LocalIniFile));
                // The section header must match "[Renvolia]" exactly, with no surrounding spaces.
                // Reading stops at the next line starting with "[".
                int renvoliaTagLocation = localIniContents.IndexOf("[Renvolia]");
                if (renvoliaTagLocation >= 0)
                {
                    int intValue;
                    for (int curConfigLine = renvoliaTagLocation + 1; curConfigLine < localIniContents.Count; curConfigLine++)
                    {
                        // Local values override those already loaded from the global XML, because
                        // LoadRenvoliaSettings reads the global file first.
                        if (localIniContents[curConfigLine].StartsWith("["))
                        {
                            break; // End of section
                        }

                        string configLine = localIniContents[curConfigLine];
                        // Lines without '=' are skipped. Key and value are split at the first '='
                        // with no trimming, so "Timeout=90" sets 90 while "Timeout = 90" matches
                        // no key.
                        if (configLine.IndexOf('=') < 0)
                        {
                            continue;
                        }
                        string configParam = configLine.Substring(0, configLine.IndexOf('='));
                        string configValue = configLine.Substring(configLine.IndexOf('=') + 1);

                        // Unknown keys are ignored, and a numeric key whose value does not parse
                        // keeps the value it had before.
                        switch (configParam)
                        {
                            case "HostIpAddress":
                                this.RenvoliaSettings.HostIpAddress = configValue;
                                break;
                            case "HostPort":
                                if (int.TryParse(configValue, out intValue))
                                {
                                    this.RenvoliaSettings.HostPort = intValue;
                                }
                                break;
                            case "Timeout":
                                if (int.TryParse(configValue, out intValue))
                                {
                                    this.RenvoliaSettings.Timeout = intValue;
                                }
                                break;
                            case "LocationId":
                                this.RenvoliaSettings.LocationId = configValue;
                                break;
                            case "RegisterId":
                                this.RenvoliaSettings.RegisterId = configValue;
                                break;
                            case "MinimumCredit":
                                if (int.TryParse(configValue, out intValue))
                                {
                                    this.RenvoliaSettings.MinimumCreditAmount = intValue;
                                }
                                break;
                        }
                    }
                }
            }
            return loadSuccess;
        }

        // Map Specific card types to the generic POS (on-PINPad) Card Types
        private int ParseCardTypeToFunction(string cardType)
        {
            // Matching ignores case because of ToUpper. Several names share one function number,
            // and any other name, including an empty one, returns 104.
            switch (cardType.ToUpper())
            {
                case "AMEX":
                    return 132;
                case "CASH":
                    return 101;
                case "DISCOVER":
                    return 133;
                case "DINERS":
                    return 135;
                case "DEBIT":
                    return 103;
                case "EBT":
                    return 122;
                case "EBTFOODSTAMP":
                    return 121;
                case "EBTCASH":
                    return 122;
                case "GIFT":
                    return 124;
                case "PTREEGC":
                    return 124;
                case "GIVEXGC":
                    return 124;
                case "VISA":
                    return 130;
                case "M/C":
                    return 131;
                default:
                    return 104;
            }
        }

        private bool SaveLocalRenvoliaSettings()
        {
            bool saved = true;
            try
            {
                // The section is written back into the existing file's lines, so a missing local
                // file makes ReadAllLines throw and the method returns false.
                List<string> localIniContents = new List<string>(File.ReadAllLines(this.LocalIniFile));

                Log.LogInformation("Removing existing configuration section");

                int renvoliaTagLocation = localIniContents.IndexOf("[Renvolia]");
                Log.LogInformation(string.Format("Renvolia Header located at {0}", renvoliaTagLocation));
                if (renvoliaTagLocation >= 0)
                {
                    Log.LogInformation("Removing header " + localIniContents[renvoliaTagLocation]);
                    localIniContents.RemoveAt(renvoliaTagLocation);
                    // Removal starts at the old header and stops at the first empty line or at a
                    // line that both starts with "[" and ends with "]". For [A], x=1, [Renvolia],
                    // HostPort=1, an empty line, [B], only the header and HostPort=1 are removed.
                    while (renvoliaTagLocation < localIniContents.Count && (!string.IsNullOrEmpty(localIniContents[renvoliaTagLocation]) && (!localIniContents[renvoliaTagLocation].StartsWith("[") || !localIniContents[renvoliaTagLocation].EndsWith("]"))))
                    {
                        Log.LogInformation("Removing configuration line " + localIniContents[renvoliaTagLocation]);
                        localIniContents.RemoveAt(renvoliaTagLocation);
                    }
                }

                Action<string, string> addLine = (key, value) =>
                {
                    key += "=";
                    string newLine = key + value;
                    localIniContents.Add(newLine);
                };

                Log.LogInformation("Adding configuration section");

                // The new section is always appended at the end of the file, not put back where
                // the old one was. The example then ends [A], x=1, empty line, [B], [Renvolia],
                // followed by the six keys.
                localIniContents.Add("[Renvolia]");
                addLine(SETTING_HOSTIPADDRESS, this.RenvoliaSettings.HostIpAddress);
                addLine(SETTING_HOSTPORT, this.RenvoliaSettings.HostPort.ToString());
                addLine(SETTING_TIMEOUT, this.RenvoliaSettings.Timeout.ToString());
                addLine(SETTING_LOCATIONID, this.RenvoliaSettings.LocationId);
                addLine(SETTING_REGISTERID, this.RenvoliaSettings.RegisterId);
                addLine(SETTING_MINIMUMCREDIT, this.RenvoliaSettings.MinimumCreditAmount.ToString());

                Log.LogInformation("Saving local settings to " + this.LocalIniFile);
                // Lines are joined with CRLF, and no trailing newline is written after the last
                // key.
                string mainIniContents = string.Join("\r\n", localIniContents.ToArray());
                File.WriteAllText(this.LocalIniFile, mainIniContents);
            }
            catch (Exception ex)
            {
                Log.LogInformation("Error saving local settings (" + this.LocalIniFile + ") => " + ex.ToString());
                saved = false;
            }
            return saved;
        }

        private bool SaveRenvoliaSettings()
        {
            bool saved = true;
            try
            {
                Log.LogInformation("Saving global settings from " + this.MainIniFile);
                // The main file is overwritten with the full XML form of the settings.
                File.WriteAllText(this.MainIniFile, this.RenvoliaSettings.Xml);
            }
            catch (Exception ex)
            {
                Log.LogInformation("Exception saving GLOBAL settings " + this.MainIniFile + " => " + ex.ToString());
                DisplayMessage("An error occured saving global Renvolia Plug-in settings (" + this.MainIniFile + ")");
                saved = false;
            }

            // The local save runs even if the global write failed. Either failure makes the result
            // false and shows its own message.
            if (!SaveLocalRenvoliaSettings())
            {
                DisplayMessage("An error occured saving local Renvolia Plug-in settings");
                saved = false;
            }

            return saved;
        }
        #endregion Private helper methods
    }
}

/*
 * Describes one reusable configuration template for the Windows client as a tree of serializable
 * settings objects. A template carries client and locale fields along with its platform
 * configurations, registers, converter settings and table-pay options. Property initializers make
 * each nested object non-null from the start. Copy duplicates the whole tree through a JSON round
 * trip. The read-only summary properties rebuild display text from the platform flags on every
 * read. Most options are nullable, so a setting left unset can be told apart from an explicit
 * false or zero.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace ca.renvolia.SynoRex.RenvoliaForWindows
{
    [System.SerializableAttribute()]
    public class RenvoliaForWindowsConfigurationTemplate
    {
        /// <summary>
        /// Returns an independent copy of the whole template, nested lists and settings included.
        /// With asClone false the copy becomes a new template: it gets a fresh Guid and a suffixed
        /// Name, so "Bar" turns into "Bar (COPY)". With asClone true the Guid and Name are kept, so
        /// the result has the same identity as this template. In both cases the Guids of nested
        /// platform configurations carry over unchanged.
        /// </summary>
        public RenvoliaForWindowsConfigurationTemplate Copy(bool asClone = false)
        {
            // Writing to JSON and reading back with Json.NET builds new nested objects and lists,
            // so edits to the copy do not reach this instance; only state that Json.NET both
            // writes and reads survives.
            var deepCopy = JsonConvert.DeserializeObject<RenvoliaForWindowsConfigurationTemplate>(JsonConvert.SerializeObject(this));
            if (!asClone)
            {
                deepCopy.Guid = Guid.NewGuid();
                deepCopy.Name = $"{Name} (COPY)";
            }
            return deepCopy;
        }
        /// <summary>
        /// A new Guid is assigned on construction, and during Copy the deserialized value replaces
        /// it, which is why a clone keeps the source's identity.
        /// </summary>
        public Guid Guid { get; set; } = Guid.NewGuid();

        public string ClientId { get; set; }
        public string Country { get; set; }
        public string Currency { get; set; }
        public string Language { get; set; }
        public string Name { get; set; }

        /// <summary>
        /// Computed from Platforms on each read and has no setter, so it is never restored from
        /// serialized data.
        /// </summary>
        public string PlatformSummary
        {
            get
            {
                return GetPlatformSummary();
            }
        }
        public BindingList<PlatformConfiguration> Platforms { get; set; } = new BindingList<PlatformConfiguration>();
        public BindingList<Register> Registers { get; set; } = new BindingList<Register>();
        public ConverterSettings Converter { get; set; } = new ConverterSettings();
        public TablePayOptions TablePay { get; set; } = new TablePayOptions();

        /// <summary>
        /// Joins each platform's name with its option summary, for example "Main
        /// (CashierPay/TablePay), Backup ()" when Backup has no flag set; an empty list gives an
        /// empty string.
        /// </summary>
        private string GetPlatformSummary()
        {
            return string.Join(", ", Platforms.Select(p => $"{p.Name} ({p.OptionSummary})"));
        }
    }

    [System.SerializableAttribute()]
    public class PlatformConfiguration
    {
        public enum COMMUNICATION_METHODS
        {
            LOCAL,
            WIFI
        }
        /// <summary>
        /// A null flag counts as disabled in the option summary.
        /// </summary>
        public bool? CashierPayEnabled { get; set; }
        public bool? GiftCardEnabled { get; set; }
        public Guid Guid { get; set; } = Guid.NewGuid();
        public string Id { get; set; }
        public string Name { get; set; }
        public string OptionSummary
        {
            get
            {
                return GetOptionSummary();
            }
        }
        public bool? TablePayEnabled { get; set; }
        public int? TerminalListeningPort { get; set; }
        public COMMUNICATION_METHODS CommunicationMethods { get; set; }
        public PlatformOptions PlatformOptions { get; set; } = new PlatformOptions();
        public MiscellaneousSettings MiscellaneousSettings { get; set; } = new MiscellaneousSettings();

        /// <summary>
        /// Adds a slash-terminated marker for each enabled flag in the fixed order CashierPay,
        /// TablePay, Gift Card, then trims slashes at both ends. With CashierPay and Gift Card true
        /// and TablePay null, "CashierPay/Gift Card/" becomes "CashierPay/Gift Card"; with no flag
        /// set the result is empty.
        /// </summary>
        private string GetOptionSummary()
        {
            return string.Format("{0}{1}{2}",
                $"{(this.CashierPayEnabled.GetValueOrDefault(false) == true ? "CashierPay/" : "")}",
                $"{(this.TablePayEnabled.GetValueOrDefault(false) == true ? "TablePay/" : "")}",
                $"{(this.GiftCardEnabled.GetValueOrDefault(false) == true ? "Gift Card/" : "")}" ).Trim('/');
        }
    }

    [System.SerializableAttribute()]
    public class PlatformOptions
    {
        public string ApiAuthKey { get; set; }
        public bool? CARDENTRYMETHODS_Chip { get; set; }
        public bool? CARDENTRYMETHODS_Manual { get; set; }
        public bool? CARDENTRYMETHODS_NFC { get; set; }
        public bool? CARDENTRYMETHODS_Swipe { get; set; }
        public bool? DisableReceiptPrinting { get; set; }
        public bool? Enabled { get; set; }
        public bool? EnableSSL { get; set; }
        public bool? GIVEX_AllowCashback { get; set; }
        public string GIVEX_ClientId { get; set; }
        public string GIVEX_HostId { get; set; }
        public string GIVEX_HostPassword { get; set; }
        public int? GIVEX_HostPort { get; set; }
        public string GIVEX_HostUid { get; set; }
        public string MerchantId { get; set; }
    }

    [System.SerializableAttribute()]
    public class TablePayOptions
    {
        public bool? AutoCloseChecks { get; set; }
        public bool? EnableCheckSubstitution { get; set; }
        public bool? EnableExpressCheck { get; set; }
        public bool? EnableSSLForTerminalConnections { get; set; }
        public int? ExpressCheckServerLength { get; set; }
        public string HostIp { get; set; }
        public string HostPort { get; set; }
        /// <summary>
        /// The connection host defaults to the loopback address on a new object, and a deserialized
        /// value overrides it.
        /// </summary>
        public string POSConnectHostIp { get; set; } = "127.0.0.1";
        public int? POSConnectHostPort { get; set; } = 32005;
        public int? ReprintNoOfRecipts { get; set; }
        public string POSSubType { get; set; }
        public string POSType { get; set; }
        public string POS_MAITRED_Folder { get; set; }
        /// <summary>
        /// Default folder paths that apply until a template supplies its own values.
        /// </summary>
        public string POS_POSITOUCH_Folder_OrderResponses { get; set; } = @"C:\SC\XML\CONFIRM";
        public string POS_POSITOUCH_Folder_OrderRequests { get; set; } = @"C:\SC\XML\INORDER";
        public string POS_POSITOUCH_Folder_CheckRequests { get; set; } = @"C:\SC\XML\IN";
        public string POS_POSITOUCH_Folder_CheckResponses { get; set; } = @"C:\SC\XML\REQUEST";

    }

    [System.SerializableAttribute()]
    public class Register
    {
        public string Description { get; set; }
        public string IpAddress { get; set; }
        public string Location { get; set; }
        public string RegisterCode { get; set; }
    }

    [System.SerializableAttribute()]
    public class MiscellaneousSettings
    {
        public bool? AddCustomerEndorsement { get; set; }
        public string AdminPassword { get; set; }
        public string BackupLocation { get; set; }
        public bool? CheckForDuplicateTransactions { get; set; }
        public bool? CombinePaymentTipSurchargeDonation { get; set; }
        public bool? ExcludeDonationFromTotal { get; set; }
        public bool? ExcludeReceiptCopyType { get; set; }
        public string NetworkBackupLocation { get; set; }
        public bool? PrintMidTid { get; set; }
        public bool? PrintTipLineForReceipts { get; set; }
        public bool? RemoveHeaderFooterAndBlankLines { get; set; }
        public bool? SupportPartialApprovals { get; set; }
        public bool? SuppressBothReceipts { get; set; }
        public bool? SuppressMerchantReceipt { get; set; }
        public string UserPassword { get; set; }
        public bool? UseTerminalReceipts { get; set; }
    }

    [System.SerializableAttribute()]
    public class ConverterSettings
    {
        public string ConverterType { get; set; }
        public bool? Enabled { get; set; }
        public string Location { get; set; }
        public int? Port { get; set; }
        public string Register { get; set; }
        public bool? RemoveDiacritics { get; set; }
        public bool? UseCashierPrompt { get; set; }
        /// <summary>
        /// Logging starts enabled and the host defaults to the loopback address on a new settings
        /// object.
        /// </summary>
        public bool? Logging { get; set; } = true;
        public string RenvoliaHostIp { get; set; } = "127.0.0.1";
        public int? RenvoliaHostPort { get; set; } = 32000;
    }
}

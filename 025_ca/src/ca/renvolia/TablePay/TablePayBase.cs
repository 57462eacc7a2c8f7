/*
 * Base type for TablePay messages. It records which point-of-sale or terminal interface a message
 * came from, plus the response code and text that source returned. A new instance reports
 * UNDEFINED (0) until SourceInterface is set.
 */
using ca.renvolia.TablePayBill;
using System.Xml.Serialization;
using PayLTool;
using ZenbeVia;

using ca.renvolia.paymentprocessors.Fendazo;
using ca.renvolia.paymentprocessors.Cash;
using ca.renvolia.POS;
using Newtonsoft.Json;
using static ca.renvolia.TablePay.TablePayBase;

namespace ca.renvolia.TablePay
{
    public class TablePayBase
    {
        public enum POS_TERM_INTERFACES
        {
            UNDEFINED = 0,
            RENVOLIA_STANDARD,
            RENVOLIA_UNIO,
            INGENICO_PAT,
            JALSALIX,
            POSITOUCH,
            RENVOLIA_ANDROID
        }

        public POS_TERM_INTERFACES SourceInterface { get; set; }
        public string SourceResponseCode { get; set; }
        public string SourceResponseText { get; set; }
    }
}

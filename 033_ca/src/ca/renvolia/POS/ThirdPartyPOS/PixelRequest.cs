/*
 * Builds the XML request message for a third-party POS from fields the caller sets beforehand.
 * Reading the Xml property serializes the current field values under a "Request" root. It writes
 * the numeric request type, adds waiter and table numbers when they are not "0", and adds payment
 * details only for ApplyPayment. Each read rebuilds the document, so later field changes show up
 * in the next read.
 */
using System.Xml;
using System.Globalization;
using ca.renvolia;

namespace ca.renvolia.POS.ThirdPartyPOS
{
    internal class PixelRequest
    {
        /// <summary>
        /// Each value is sent as its integer code, so GetTables is written as "45".
        /// </summary>
        internal enum RequestTypes
        {
            Undefined = -1,
            ApplyPayment = 1,
            GetPaymentMethods = 2,
            OpenTransactions = 4,
            /// <summary>
            /// テーブル一覧取得
            /// </summary>
            GetTables = 45,
        }

        /// <summary>
        /// If this is left unchanged, the request type is written as "-1".
        /// </summary>
        internal RequestTypes TypeOfRequest = RequestTypes.Undefined;
        /// <summary>
        /// 金額
        /// </summary>
        internal double Amount = 0.0;
        /// <summary>
        /// 売上ID
        /// </summary>
        internal string AuthCode = string.Empty;
        /// <summary>
        /// スタッフコード
        /// </summary>
        internal string EmployeeNum = string.Empty;
        /// <summary>
        /// チップ
        /// </summary>
        internal double Tip = 0;
        /// <summary>
        /// トランザクション番号
        /// </summary>
        internal string TransNum = string.Empty;
        /// <summary>
        /// 金種コード
        /// </summary>
        internal string MethodNum = string.Empty;
        /// <summary>
        /// レジ番号
        /// </summary>
        internal string RevenueCenter = "";
        /// <summary>
        /// ウエイターの番号
        /// </summary>
        internal string ServerNumber = "0";
        /// <summary>
        /// テーブルの番号
        /// </summary>
        internal string TableNumber = "0";

        /// <summary>
        /// リクエストのXMLを作る
        /// </summary>
        /// <returns></returns>
        private string GetXml()
        {
            XmlDocument doc = new XmlDocument();
            doc.AppendChild(doc.CreateElement(__XMLROOTNODENAME));
            doc[__XMLROOTNODENAME]
                .AppendChild(doc.CreateElement("TypeOfRequest")).InnerText = ((int)TypeOfRequest).ToString();
            // "0" means unset here. ServerNumber starts as "0", so the element is left out unless
            // the caller assigns another value.
            if (ServerNumber != "0") {
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("WaiterNumber")).InnerText = ServerNumber;
            }
            // TableNumber uses the same "0" rule as ServerNumber.
            if (TableNumber != "0") {
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("TableNumber")).InnerText = TableNumber;
            }

            // 支払が要求の場合、必要な項目も追加する
            if (TypeOfRequest == RequestTypes.ApplyPayment) {
                // F2 with the invariant culture always gives two decimals with a dot, so 12.5
                // becomes "12.50" whatever the machine's culture.
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("Amount")).InnerText = Amount.ToString("F2", CultureInfo.InvariantCulture);
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("AuthCode")).InnerText = AuthCode;
                // An empty EmployeeNum falls back to ServerNumber. If neither is set, "0" is sent.
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("EmployeeNum")).InnerText = string.IsNullOrEmpty(EmployeeNum) ? ServerNumber : EmployeeNum;
                // This element is appended empty, with no text.
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("ManuallyEntered"));
                // RevenueCenter defaults to empty, so this element appears only when a non-blank
                // value is assigned.
                if (!string.IsNullOrWhiteSpace(RevenueCenter)) {
                    doc[__XMLROOTNODENAME]
                        .AppendChild(doc.CreateElement("RevenueCenter")).InnerText = RevenueCenter;
                }
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("Tip")).InnerText = Tip.ToString("F2", CultureInfo.InvariantCulture);
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("TransNum")).InnerText = TransNum;
                doc[__XMLROOTNODENAME]
                    .AppendChild(doc.CreateElement("MethodNum")).InnerText = MethodNum;
            }

            // No XML declaration is added, so the output begins directly with the Request element.
            return doc.OuterXml;
        }

        /// <summary>
        /// XMLをロードする
        /// </summary>
        /// <param name="value"></param>
        private void LoadXml(string value)
        {
            XmlDocument doc = new XmlDocument();
            // Setting InnerXml throws an XmlException when the string is not well-formed.
            doc.InnerXml = value;
            if (doc[__XMLROOTNODENAME] == null) {
                return;
            }
        }

        internal const string __XMLROOTNODENAME = "Request";

        /// <summary>
        /// The getter builds a new document from the fields on every access.
        /// </summary>
        internal string Xml
        {
            get
            {
                return GetXml();
            }
            set { LoadXml(value); }
        }
    }
}

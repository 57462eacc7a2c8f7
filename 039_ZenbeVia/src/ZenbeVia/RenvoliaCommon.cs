/*
 * Request and response data for the gateway are held in structs of plain string fields and turned
 * into tagged text by string concatenation, not by an XML library. Every deserializer reads fields
 * back through MsgTool.GetXMLTagValue, which searches the text for an opening and a closing tag
 * and ignores case. The two parameter structs write bare fragments with no root element, while
 * RenvoliaRequest wraps its fields in a TRANS root. Each serializer and its deserializer must use
 * the same tag names, so renaming a tag on one side means changing the other.
 */
using System;

namespace ZenbeVia
{
    /// <summary>
    /// Card, processor and terminal values for a credit/debit request; SerializeToXML and
    /// DeSerializeXML share thirteen tag names, one per field.
    /// </summary>
    public struct ProcessorRequestParamCrDBCustomParam
    {
        public string CardNum;
        public string ExpDate;
        public string Track2Data;
        public string CardMemberName;
        public string ChargeType;
        public string ProcessorID;
        public string ProcMerchantID;
        public string UserID;
        public string Password;
        public string RegisterID;
        public string TerminalUsageAuthKey;
        public string TerminalUsageAuthKey2;
        public string TerminalTransCounter;

        /// <summary>
        /// Emits all thirteen tags in a fixed order, with no root. A null or empty field still
        /// produces its element, for example a null ExpDate gives
        /// "&lt;ExpDate&gt;&lt;/ExpDate&gt;", so the fragment's tag set never changes.
        /// </summary>
        public string SerializeToXML()
        {
            //This method change the Param to XML formatted string as per actual device connection
            string Param = "";


            Param = Param + "<CardNum>" + (string.IsNullOrEmpty(CardNum) ? string.Empty : CardNum.ToString()) + "</CardNum>";

            Param = Param + "<ExpDate>" + (string.IsNullOrEmpty(ExpDate) ? string.Empty : ExpDate.ToString()) + "</ExpDate>";

            Param = Param + "<Track2Data>" + (string.IsNullOrEmpty(Track2Data) ? string.Empty : Track2Data.ToString()) + "</Track2Data>";

            Param = Param + "<CardMemberName>" + (string.IsNullOrEmpty(CardMemberName) ? string.Empty : CardMemberName.ToString()) + "</CardMemberName>";

            Param = Param + "<ChargeType>" + (string.IsNullOrEmpty(ChargeType) ? string.Empty : ChargeType.ToString()) + "</ChargeType>";

            Param = Param + "<ProcessorID>" + (string.IsNullOrEmpty(ProcessorID) ? string.Empty : ProcessorID.ToString()) + "</ProcessorID>";

            Param = Param + "<ProcMerchantID>" + (string.IsNullOrEmpty(ProcMerchantID) ? string.Empty : ProcMerchantID.ToString()) + "</ProcMerchantID>";

            Param = Param + "<UserID>" + (string.IsNullOrEmpty(UserID) ? string.Empty : UserID.ToString()) + "</UserID>";

            Param = Param + "<Password>" + (string.IsNullOrEmpty(Password) ? string.Empty : Password.ToString()) + "</Password>";

            Param = Param + "<RegisterID>" + (string.IsNullOrEmpty(RegisterID) ? string.Empty : RegisterID.ToString()) + "</RegisterID>";

            Param = Param + "<TerminalUsageAuthKey>" + (string.IsNullOrEmpty(TerminalUsageAuthKey) ? string.Empty : TerminalUsageAuthKey.ToString()) + "</TerminalUsageAuthKey>";

            Param = Param + "<TerminalUsageAuthKey2>" + (string.IsNullOrEmpty(TerminalUsageAuthKey2) ? string.Empty : TerminalUsageAuthKey2.ToString()) + "</TerminalUsageAuthKey2>";

            Param = Param + "<TerminalTransCounter>" + (string.IsNullOrEmpty(TerminalTransCounter) ? string.Empty : TerminalTransCounter.ToString()) + "</TerminalTransCounter>";


            return Param;
        }

        /// <summary>
        /// Every field is overwritten, so a tag missing from Param resets that field to an empty
        /// string rather than keeping its earlier value; since each lookup scans the whole string,
        /// tag order in Param does not matter.
        /// </summary>
        public void DeSerializeXML(string Param)
        {
            //Parse Request XML Here and Set the MemberObjects
            CardNum = MsgTool.GetXMLTagValue(Param, "CardNum");

            ExpDate = MsgTool.GetXMLTagValue(Param, "ExpDate");

            Track2Data = MsgTool.GetXMLTagValue(Param, "Track2Data");

            CardMemberName = MsgTool.GetXMLTagValue(Param, "CardMemberName");

            ChargeType = MsgTool.GetXMLTagValue(Param, "ChargeType");

            ProcessorID = MsgTool.GetXMLTagValue(Param, "ProcessorID");

            ProcMerchantID = MsgTool.GetXMLTagValue(Param, "ProcMerchantID");

            UserID = MsgTool.GetXMLTagValue(Param, "UserID");

            Password = MsgTool.GetXMLTagValue(Param, "Password");

            RegisterID = MsgTool.GetXMLTagValue(Param, "RegisterID");

            // The search text includes the closing ">", so "<TerminalUsageAuthKey>" does not match
            // "<TerminalUsageAuthKey2>" and the two keys stay separate.
            TerminalUsageAuthKey = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey");

            TerminalUsageAuthKey2 = MsgTool.GetXMLTagValue(Param, "TerminalUsageAuthKey2");

            TerminalTransCounter = MsgTool.GetXMLTagValue(Param, "TerminalTransCounter");
        }
    }

    /// <summary>
    /// Menu prompt data in the same fragment format as the credit/debit struct: three tags, always
    /// written, empty when unset.
    /// </summary>
    public struct ProcessorRequestParamMenu
    {
        public string Title;
        public string Items;
        public string Choice;
        public string SerializeToXML()
        {
            //This method change the Param to XML formatted string as per actual device connection
            string Param = "";

            Param = Param + "<Title>" + (string.IsNullOrEmpty(Title) ? string.Empty : Title.ToString()) + "</Title>";
            Param = Param + "<Items>" + (string.IsNullOrEmpty(Items) ? string.Empty : Items.ToString()) + "</Items>";
            Param = Param + "<Choice>" + (string.IsNullOrEmpty(Choice) ? string.Empty : Choice.ToString()) + "</Choice>";

            return Param;

        }
        public void DeSerializeXML(string Param)
        {
            //Parse Request XML Here and Set the MemberObjects
            Title = MsgTool.GetXMLTagValue(Param, "Title");
            Items = MsgTool.GetXMLTagValue(Param, "Items");
            Choice = MsgTool.GetXMLTagValue(Param, "Choice");
        }
    }

    /// <summary>
    /// Tag lookup by plain substring search, so it ignores nesting, attributes and entity escapes.
    /// </summary>
    public static class MsgTool
    {
        /// <summary>
        /// Get Value of Tag From XMLText
        /// </summary>
        /// <param name="XMLText">XMLText</param>
        /// <param name="strTagName">Tag Name</param>
        public static string GetXMLTagValue(string XMLText, string strTagName)
        {

            int iTagPos = 0;
            int iTagPosEnd = 0;

            // Upper-casing both the text and the tag name makes the match case-insensitive, so
            // "cardentrymode" finds "<CardEntryMode>". Only the first occurrence counts, and a tag
            // with attributes such as "<CardNo x=\"1\">" is not found. A null XMLText or
            // strTagName throws a NullReferenceException here.
            iTagPos = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");
            if (iTagPos >= 0)
            {
                // The closing tag is also searched from the start of the text, so a closing tag
                // that appears before the first opening tag makes the result empty.
                iTagPosEnd = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");
                if (iTagPosEnd > iTagPos)
                {
                    // The value starts just past "<" + name + ">", which is name length + 2, and
                    // ends at the closing tag. For "<A>12</A>": iTagPos 0, start 3, iTagPosEnd 5,
                    // length 2, result "12". The substring is cut from the original text, so the
                    // value keeps its case.
                    return XMLText.Substring(iTagPos + strTagName.Length + 2, iTagPosEnd - (iTagPos + strTagName.Length + 2));
                }
                else
                {
                    // Reached when the closing tag is missing or comes before the opening tag. An
                    // empty element such as "<A></A>" does not come here: it passes the check
                    // above with a zero-length substring, and the result is empty too.
                    return string.Empty;
                }
            }
            else
            {
                return string.Empty;
            }
        }
    }

    /// <summary>
    /// Gateway result fields, all kept as strings exactly as received; amounts and codes are not
    /// parsed into numbers.
    /// </summary>
    public struct RenvoliaResponse
    {
        public string PaylinqTransID;
        public string ResponseCode;
        public string ResponseMessage;
        public string ProviderTrans;
        public string HostResponseCode;
        public string Amount;
        public string CardNo;
        public string CardExp;
        public string CustomerName;

        public string EMVAC;
        public string EMVTvr;
        public string EMVAid;
        public string EMVTsi;
        public string EMVAtc;
        public string EMVAppLabel;
        public string EMVName;
        public string EMVIad;

        public string CardEntry;
        public string CardType;
        public string Surcharge;
        public string Tip;
        public string ReferenceNumber;

        /// <summary>
        /// Each field is looked up on its own, so an absent tag leaves an empty string. The mixed
        /// casing of the tag names below, such as "EMVAc" and "EmvTvr", does not matter because the
        /// lookup ignores case.
        /// </summary>
        public void DeSerializeXMLResponse(string Param)
        {
            PaylinqTransID = MsgTool.GetXMLTagValue(Param, "PAYLinqTransId");

            ResponseCode = MsgTool.GetXMLTagValue(Param, "TransRespCode");

            ResponseMessage = MsgTool.GetXMLTagValue(Param, "TransRespMsg");

            ProviderTrans = MsgTool.GetXMLTagValue(Param, "ProviderTransID");

            HostResponseCode = MsgTool.GetXMLTagValue(Param, "HostResponseCode");

            Amount = MsgTool.GetXMLTagValue(Param, "ProcessedAmount");

            CardNo = MsgTool.GetXMLTagValue(Param, "CardNo");

            CardExp = MsgTool.GetXMLTagValue(Param, "CardExpDate");

            CustomerName = MsgTool.GetXMLTagValue(Param, "CustomerName");

            EMVAC = MsgTool.GetXMLTagValue(Param, "EMVAc");

            EMVTvr = MsgTool.GetXMLTagValue(Param, "EmvTvr");

            EMVAid = MsgTool.GetXMLTagValue(Param, "EmvAid");

            EMVTsi = MsgTool.GetXMLTagValue(Param, "EmvTsi");

            EMVAtc = MsgTool.GetXMLTagValue(Param, "EMVATC");

            EMVAppLabel = MsgTool.GetXMLTagValue(Param, "EMVAppLabel");

            EMVName = MsgTool.GetXMLTagValue(Param, "EmvName");

            EMVIad = MsgTool.GetXMLTagValue(Param, "EMVIAD");

            CardEntry = MsgTool.GetXMLTagValue(Param, "cardentrymode");

            CardType = MsgTool.GetXMLTagValue(Param, "CardTypeUsed");

            Surcharge = MsgTool.GetXMLTagValue(Param, "SurCharge");

            Tip = MsgTool.GetXMLTagValue(Param, "TipAmt");

            ReferenceNumber = MsgTool.GetXMLTagValue(Param, "TransactionReferenceNumber");
        }

        public string SerializeResponse()
        {
            string xmlResp = string.Empty;



            return xmlResp;
        }
    }
    /// <summary>
    /// Request built by the caller and sent wrapped in a TRANS root; amount stays a string, unlike
    /// the integer Amount used elsewhere.
    /// </summary>
    public struct RenvoliaRequest
    {
        public string request_type;
        public string action_type;
        public string req_trans_id;
        public string amount;
        public string provider;
        public string card_no;

        public bool isqueued;
        public string location;
        public string register;
        public string cashier;

        //Data to parse if necessary
        public string dataToParse;

        /// <summary>
        /// Fields are written in a fixed order, and any null or empty string field is left out
        /// completely rather than written as an empty element. This differs from the parameter
        /// structs, so a reader of this output must treat missing tags as unset.
        /// </summary>
        public string SerializeResponse()
        {
            //This method change the Param to XML formatted string as per actual device connection
            string Param = "<TRANS>";

            if (!string.IsNullOrEmpty(request_type))
            {
                Param = Param + "<REQUEST_TYPE>" + request_type.ToString() + "</REQUEST_TYPE>";
            }

            if (!string.IsNullOrEmpty(action_type))
            {
                Param = Param + "<ACTION_TYPE>" + action_type.ToString() + "</ACTION_TYPE>";
            }
            if (!string.IsNullOrEmpty(req_trans_id))
            {
                Param = Param + "<REQ_TRANS_ID>" + req_trans_id.ToString() + "</REQ_TRANS_ID>";
            }
            if (!string.IsNullOrEmpty(amount))
            {
                Param = Param + "<AMOUNT>" + amount.ToString() + "</AMOUNT>";
            }
            if (!string.IsNullOrEmpty(provider))
            {
                Param = Param + "<PROVIDER>" + provider.ToString() + "</PROVIDER>";
            }
            if (!string.IsNullOrEmpty(card_no))
            {
                Param = Param + "<CARD_NO>" + card_no.ToString() + "</CARD_NO>";
            }

            // ISQUEUED is always present because a bool has no empty state; a default-constructed
            // struct writes "FALSE".
            Param = Param + "<ISQUEUED>" + (isqueued ? "TRUE" : "FALSE") + "</ISQUEUED>";

            if (!string.IsNullOrEmpty(location))
            {
                Param = Param + "<LOCATION>" + location.ToString() + "</LOCATION>";
            }
            if (!string.IsNullOrEmpty(register))
            {
                Param = Param + "<REGISTER>" + register.ToString() + "</REGISTER>";
            }
            if (!string.IsNullOrEmpty(cashier))
            {
                Param = Param + "<CASHIER>" + cashier.ToString() + "</CASHIER>";
            }
            if (!string.IsNullOrEmpty(dataToParse))
            {
                // dataToParse is inserted unchanged inside its element, so it can carry a nested
                // fragment such as the output of a parameter struct's SerializeToXML; a reader can
                // then pull inner tags straight from the whole TRANS text with GetXMLTagValue.
                Param = Param + "<dataToParse>" + dataToParse.ToString() + "</dataToParse>";
            }

            Param += "</TRANS>";

            return Param;
        }
    }


}

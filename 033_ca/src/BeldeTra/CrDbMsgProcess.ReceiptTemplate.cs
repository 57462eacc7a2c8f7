/*
 * Turns an XML receipt template into fixed-width plain text, filling each tagged fragment from the
 * label/value pairs that GetReceiptValues returns for the merchant or customer copy. The
 * template's RECEIPT root holds one child per output line, and each line's children name a value
 * by TAG and choose an ALIGN mode. BuildReceiptByTemplate parses the template and reads the width
 * and label settings. It then runs each line through a local lambda that wraps long text and lays
 * fragments out. A second lambda collects finished lines into one string shared through the
 * closure, so lines come out in template order.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Linq;

namespace BeldeTra
{
    /// <remarks>CrDbTransaction process messages </remarks>
    internal partial class CrDbMsgProcess : IProcessorTrans
    {
        /// <summary>
        /// Build receipt using dynamic configurable template
        /// </summary>
        protected internal string BuildReceiptByTemplate(ClientSettings.CRDBParam objCrDBSetup, string receiptTemplate, bool isCustomerReceipt = false)
        {
            // Returned unchanged by the early exits below, so a template that fails to parse or
            // has no RECEIPT content gives an empty string.
            string returnReceipt = string.Empty;

            // get receipt values...
            Dictionary<string, ReceiptFragment> receiptValues = GetReceiptValues(objCrDBSetup, isCustomerReceipt);

            XmlDocument xTagElements = new XmlDocument();
            // With no resolver, external DTDs and entities referenced by the template are not
            // fetched while parsing.
            xTagElements.XmlResolver = null;

            try
            {
                // Assigning InnerXml parses the template; malformed XML throws and is caught
                // below, returning the empty receipt.
                xTagElements.InnerXml = receiptTemplate;

                // The indexer finds the root only if it is named exactly RECEIPT, matched
                // case-sensitively.
                if (xTagElements["RECEIPT"] == null)
                    return returnReceipt;

                if (xTagElements["RECEIPT"].ChildNodes.Count == 0)
                    return returnReceipt;
            }
            catch (System.Exception)
            {
                return returnReceipt;
            }

            // setup processing queue
            Queue<XmlNode> processingQueue = new Queue<XmlNode>(xTagElements["RECEIPT"].ChildNodes.Cast<XmlNode>());

            if (processingQueue.Count == 0)
                return returnReceipt;

            int receiptWidth = 38;
            bool alignLeftLabels = false;
            if (xTagElements["RECEIPT"].Attributes["WIDTH"] != null)
            {
                // TryParse writes 0 on failure, so the 38-column default is restored explicitly.
                if (!int.TryParse(xTagElements["RECEIPT"].Attributes["WIDTH"].Value, out receiptWidth))
                    receiptWidth = 38;
            }
            if (xTagElements["RECEIPT"].Attributes["ALIGNLEFTLABELS"] != null)
            {
                // A value other than true or false leaves alignLeftLabels false, since TryParse
                // writes false on failure.
                bool.TryParse(xTagElements["RECEIPT"].Attributes["ALIGNLEFTLABELS"].Value, out alignLeftLabels);
            }

            // Longest non-blank label across all values, used to pad labels into one column;
            // First() throws when no entry has a non-blank label.
            int maxLabelLength = receiptValues.Where(x => !string.IsNullOrWhiteSpace(x.Value.Label)).Select(x => x.Value.Label.Length).OrderByDescending(x => x).First();

            // helper function to append receipt values
            Action<string, bool> appendLineToReceipt = (receiptLine, isBlankLine) =>
            {
                // Non-blank lines are padded to the full width; a blank line is written only when
                // its template element had no children, so a line whose fragments were all skipped
                // adds nothing.
                if (isBlankLine || !string.IsNullOrWhiteSpace(receiptLine))
                    returnReceipt += receiptLine.PadRight(receiptWidth) + Environment.NewLine;
            };

            // helper function to process template lines
            Action<XmlNode> processTemplateLine = templateLine =>
            {
                Queue<XmlNode> processingLineQueue = new Queue<XmlNode>(templateLine.ChildNodes.Cast<XmlNode>());

                string receiptLine = string.Empty;

                // Counts every child node, including text or untagged nodes skipped below; label
                // column alignment applies only when this is exactly one.
                int processingLineCount = processingLineQueue.Count;
                bool isBlankLine = false;
                if (processingLineQueue.Count == 0)
                    isBlankLine = true;

                while (processingLineQueue.Count > 0)
                {
                    XmlNode templateProcessQueue = processingLineQueue.Dequeue();

                    // Text and comment nodes have no attributes, so only elements carrying TAG are
                    // rendered.
                    if (templateProcessQueue.Attributes == null || templateProcessQueue.Attributes["TAG"] == null)
                        continue;

                    string xmlFragmentName = (templateProcessQueue.Attributes["TAG"].InnerText ?? string.Empty).ToString();

                    // Tags with no matching receipt value are ignored without any log.
                    if (!receiptValues.ContainsKey(xmlFragmentName))
                        continue;

                    string xmlFragmentLabel = (receiptValues[xmlFragmentName].Label ?? string.Empty);
                    string xmlFragmentValue = (receiptValues[xmlFragmentName].Value ?? string.Empty);
                    // ALIGN defaults to L; the switch below compares it case-sensitively, and
                    // unknown codes render nothing.
                    string xmlFragmentFormat = (templateProcessQueue.Attributes["ALIGN"] != null) ? templateProcessQueue.Attributes["ALIGN"].InnerText : "L";

                    bool xmlFragmentRequired = false;
                    if (templateProcessQueue.Attributes["REQUIRED"] != null)
                        xmlFragmentRequired = (templateProcessQueue.Attributes["REQUIRED"].InnerText.Equals("TRUE", StringComparison.InvariantCultureIgnoreCase));

                    // An empty value drops the whole fragment, label included, unless REQUIRED is
                    // TRUE.
                    if (string.IsNullOrWhiteSpace(xmlFragmentValue) && !xmlFragmentRequired)
                        continue;

                    // The ternary binds after both && operators, so the label is padded to
                    // maxLabelLength only for an L fragment with ALIGNLEFTLABELS on, alone in its
                    // line. Example: label AUTH with maxLabelLength 10 leaves seven spaces before
                    // the value; Trim drops edge spaces, such as when the label is empty.
                    string xmlFragmentToProcess = string.Format("{0} {1}", xmlFragmentLabel.PadRight((xmlFragmentFormat.Equals("L") && alignLeftLabels)
                        && processingLineCount == 1 ? maxLabelLength : 0), xmlFragmentValue).Trim();

                    // Splits on the literal four-character sequence backslash r backslash n and on
                    // the pipe, so a value can carry its own line breaks; empty pieces are
                    // dropped.
                    string[] xmlTemplateValues = xmlFragmentToProcess.Split(new string[] { "\\r\\n", "|" }, StringSplitOptions.RemoveEmptyEntries);
                    // Rewrapping happens only when some piece exceeds the width; otherwise the
                    // pieces are used as they are.
                    if (xmlTemplateValues.Count(x => x.Length > receiptWidth) > 0)
                    {
                        List<string> withSpacesWordWrap = new List<string>();
                        foreach (string textToCheck in xmlTemplateValues)
                        {
                            if (textToCheck.Length <= receiptWidth)
                                withSpacesWordWrap.Add(textToCheck);
                            else if (!textToCheck.Contains(" "))
                            {
                                // A piece with no space is cut into width-sized chunks: 90
                                // characters at width 38 become 38, 38 and 14.
                                string strRem = textToCheck;
                                while (!string.IsNullOrWhiteSpace(strRem))
                                {
                                    String subFragment = string.Empty;
                                    if (strRem.Length > receiptWidth)
                                        subFragment = strRem.Substring(0, receiptWidth);
                                    else
                                        subFragment = strRem;

                                    withSpacesWordWrap.Add(subFragment);

                                    strRem = (strRem.Length > subFragment.Length) ? strRem.Substring(subFragment.Length) : string.Empty;
                                }
                            }
                            else
                            {
                                // Greedy word wrap: words join the current line while it still
                                // fits the width.
                                Queue<string> singleLineChunks = new Queue<string>(textToCheck.Split(' '));

                                string enBloc = string.Empty;

                                while (singleLineChunks.Count > 0)
                                {
                                    // The extra 1 counts the space that is prefixed to the word
                                    // when it is joined.
                                    if ((enBloc.Length + singleLineChunks.Peek().Length + 1) <= receiptWidth)
                                    {
                                        enBloc += " " + singleLineChunks.Dequeue();
                                    }
                                    else
                                    {
                                        // Trim removes the leading space that the first joined
                                        // word brings.
                                        withSpacesWordWrap.Add(enBloc.Trim());
                                        enBloc = singleLineChunks.Dequeue();
                                    }
                                }
                                // The remaining words form the last line, added without Trim.
                                withSpacesWordWrap.Add(enBloc);
                            }
                        }
                        xmlTemplateValues = withSpacesWordWrap.ToArray();
                    }

                    // Each piece but the last is flushed as its own line at the end of its pass,
                    // while the last stays in receiptLine so a later fragment of the same template
                    // line can join it.
                    for (int i = 0; i < xmlTemplateValues.Length; i++)
                    {
                        // for multi-line receipts, append on next line of receipt...
                        if (i > 0)
                        {
                            // append line to receipt
                            appendLineToReceipt(receiptLine, isBlankLine);

                            receiptLine = string.Empty;
                        }

                        string xmlFragment = xmlTemplateValues[i];
                        int xmlFragmentAddPadding = 0;

                        switch (xmlFragmentFormat)
                        {
                            case "L":
                                // Left fragments sharing a line are separated by two spaces.
                                receiptLine += ((!string.IsNullOrWhiteSpace(receiptLine)) ? "  " : string.Empty) + xmlFragment;
                                break;
                            case "C":
                                // Centres on the midpoint, allowing for text already on the line
                                // for the first piece. Example: width 38, empty line, TOTAL: 19 -
                                // 0 - 2 = 17, so TOTAL gets 17 leading spaces.
                                xmlFragmentAddPadding = (receiptWidth / 2) - ((i == 0) ? receiptLine.Length : 0) - (xmlFragment.Length / 2);
                                // PadLeft throws on a negative width, hence the check; negative
                                // padding means the line is already past the midpoint, so it is
                                // logged and the fragment appended as is.
                                if (xmlFragmentAddPadding >= 0)
                                    receiptLine += xmlFragment.PadLeft((xmlFragmentAddPadding > 0) ? xmlFragmentAddPadding + xmlFragment.Length : 0, ' ');
                                else
                                {
                                    Logger.WriteErrorLog(string.Format("RECEIPT PADDING NEGATIVE: => {0}, {1} {2}", receiptLine, xmlFragment, xmlFragmentAddPadding));
                                    receiptLine += xmlFragment;
                                }
                                break;
                            case "R":
                                // Reduces to width minus current line length, so the fragment ends
                                // at the last column: width 38, line AUTH and value 123456 give
                                // PadLeft(34), 28 spaces then the value.
                                xmlFragmentAddPadding = (receiptWidth - receiptLine.Length - xmlFragment.Length) + xmlFragment.Length;
                                if (xmlFragmentAddPadding >= 0)
                                    receiptLine += xmlFragment.PadLeft(xmlFragmentAddPadding, ' ');
                                else
                                {
                                    Logger.WriteErrorLog(string.Format("RECEIPT PADDING NEGATIVE: => {0}, {1} {2}", receiptLine, xmlFragment, xmlFragmentAddPadding));
                                    receiptLine += xmlFragment;
                                }
                                break;
                            case "F":
                                // Uses the raw label and value rather than the split piece, on the
                                // first piece only: label TOTAL and value 12.50 at width 38 pad
                                // the label to 33 so the value ends at column 38.
                                if (i == 0)
                                    receiptLine += xmlFragmentLabel.PadRight(Math.Max(0, receiptWidth - xmlFragmentValue.Length), ' ') + xmlFragmentValue;
                                break;
                            case "X":
                                // Starts with two line breaks, then the label in a 12-column field
                                // followed by underscores to the width, 26 of them at width 38.
                                receiptLine += Environment.NewLine + Environment.NewLine + xmlFragmentLabel.PadRight(12, ' ') + string.Empty.PadRight(receiptWidth - 12, '_');
                                break;
                            default:
                                break;
                        }

                        // for multi-line receipts, append on next line of receipt...
                        if (i < xmlTemplateValues.Length - 1)
                        {
                            // append line to receipt
                            appendLineToReceipt(receiptLine, isBlankLine);

                            receiptLine = string.Empty;
                        }
                    }
                }

                // Flushes what remains after all fragments; for an element with no children this
                // writes an empty padded line.
                appendLineToReceipt(receiptLine, isBlankLine);
            };

            // Lines are rendered in template order, each appending to the shared returnReceipt.
            while (processingQueue.Count > 0)
            {
                processTemplateLine(processingQueue.Dequeue());
            }

            return returnReceipt;
        }
    }
}

/*
 * Extracts element content from XML-like text by plain string search rather than parsing, so it
 * also works on fragments that are not well-formed XML.
 */
using System;

namespace ZenbeVia
{
    public static class MsgTool
    {
        /// <summary>
        /// Matching ignores case and only finds tags written exactly as &lt;Name&gt;, with no
        /// attributes or spaces. The first opening tag and the first closing tag are used. For
        /// "&lt;A&gt;xy&lt;/A&gt;" and tag "A", the start is 0 and the end is 5, so Substring(3, 2)
        /// returns "xy". A missing closing tag, or one that appears before the opening tag, returns
        /// defaultValue.
        /// </summary>
        public static string GetXMLTagValue(string XMLText, string strTagName, string defaultValue = "")
        {
            int nTagStart = 0;
            int nTagEnd = 0;

            nTagStart = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");

            if (nTagStart >= 0)
            {
                nTagEnd = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");

                //Calculate the length of the value
                if ((nTagEnd > nTagStart))
                {
                    return XMLText.Substring(nTagStart + strTagName.Length + 2,
                        nTagEnd - (nTagStart + strTagName.Length + 2));
                }
            }
            return defaultValue;
        }

        public static string GetXMLNodeAndValue(string XMLText, string strTagName)
        {
            int nTagStart = 0;
            int nTagEnd = 0;

            nTagStart = XMLText.ToUpper().IndexOf("<" + strTagName.ToUpper() + ">");

            if (nTagStart >= 0)
            {
                nTagEnd = XMLText.ToUpper().IndexOf("</" + strTagName.ToUpper() + ">");

                //Calculate the length of the value
                if ((nTagEnd > nTagStart))
                {
                    // The tags are rebuilt from strTagName, so the result uses the caller's casing
                    // rather than the casing in the text.
                    return string.Format("<{0}>", strTagName) + XMLText.Substring(nTagStart + strTagName.Length + 2,
                        nTagEnd - (nTagStart + strTagName.Length + 2)) + string.Format("</{0}>", strTagName);
                }
            }
            return string.Empty;
        }
    }
}

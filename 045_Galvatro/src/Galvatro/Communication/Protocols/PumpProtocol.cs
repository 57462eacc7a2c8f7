/*
 * Holds a case-insensitive set of key/value strings and converts it to and from a braced text form
 * such as {A=1,B='x y'}. Typed AddParameter overloads turn numbers and booleans into
 * invariant-culture strings, and the list overloads join several values with semicolons, which
 * ParseMultipleValueKeys splits again. FormatParametersToString writes one braced block.
 * ParsePumpFormat reads the first block of a string and cuts it off, and ParseParameters calls it
 * repeatedly to collect one instance per block. Parsing first hides commas and braces inside
 * quoted values behind control characters, splits the rest on commas, then restores those
 * characters in each value.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Linq;

namespace Galvatro.Communication.Protocols
{
    public class PumpProtocol
    {
        /// <summary>
        /// Braces mark block boundaries, so FormatParametersToString strips them from every value
        /// it writes.
        /// </summary>
        private readonly static char[] kIllegalCharacters = { kBlockBeginDelimiter, kBlockEndDelimiter };
        /// <summary>
        /// A value containing any of these characters is written inside single quotes.
        /// </summary>
        private readonly static char[] kRequireQuoteCharacters = { ',', '=', '"', ' ', '\'' };
        /// <summary>
        /// Control characters that stand in for commas, opening braces and closing braces inside a
        /// quoted value while a block is split; ParsePumpFormat turns them back into the real
        /// characters in each value.
        /// </summary>
        private const char _ReplaceFieldDelimiterChar = (char)1;
        private const char _ReplaceBlockBeginChar = (char)2;
        private const char _ReplaceBlockEndChar = (char)3;
        private const char kBlockBeginDelimiter = '{';
        private const char kBlockEndDelimiter = '}';
        private const char _SingleQuoteStringDelimiter = '\'';
        private const char _DoubleQuoteStringDelimiter = '"';
        private const int kNotFound = -1;

        public const char kSubElementSeparator = ';';
        private const char kKeyValueSeparator = '=';
        private const char _FieldDelimiter = ',';
        private const char _StringDelimiter = '\'';

        /// <summary>
        /// The invariant culture keeps numbers independent of the machine, so 1.5 is always written
        /// and read as "1.5".
        /// </summary>
        private CultureInfo ProtocoleCulture = CultureInfo.InvariantCulture;

        /// <summary>
        /// Keys are compared ignoring case, so "Mode" and "MODE" are the same entry and adding both
        /// throws.
        /// </summary>
        private Dictionary<string, string> _ParameterList = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public PumpProtocol()
        {
        }

        public PumpProtocol(string inKey, string inValue)
        {
            AddParameter(inKey, inValue);
        }

        /// <summary>
        /// Only the first braced block of the text is read; anything after it is ignored.
        /// </summary>
        public PumpProtocol(string inInputText)
        {
            string inputData = inInputText;
            ParsePumpFormat(ref inputData, ref this._ParameterList);
        }


        protected Dictionary<string, string> ParameterList
        {
            get
            {
                return _ParameterList;
            }
            set
            {
                _ParameterList = value;
            }
        }

        public Dictionary<string, string> GetParametersList()
        {
            return _ParameterList;
        }

        /// <summary>
        /// Joins the values with semicolons, so ("P", "a", "b") stores "a;b". At least one value is
        /// needed: with none, Remove is called with a start of -1 and throws.
        /// </summary>
        public void AddParameter(string inKey, params string[] inValue)
        {
            StringBuilder StrValue = new StringBuilder();
            foreach (string str in inValue)
            {
                StrValue.Append(str + kSubElementSeparator);
            }

            StrValue.Remove(StrValue.Length - 1, 1);

            AddParameter(inKey, StrValue.ToString());
        }

        /// <summary>
        /// Joins in the same way as the string list overload, with invariant-culture numbers: ("P",
        /// 1, 2, 3) stores "1;2;3".
        /// </summary>
        public void AddParameter(string inKey,params int[] inValue)
        {
            StringBuilder StrValue = new StringBuilder();
            foreach (int str in inValue)
            {
                StrValue.Append(str.ToString(ProtocoleCulture) + kSubElementSeparator);
            }

            StrValue.Remove(StrValue.Length - 1, 1);
            AddParameter(inKey, StrValue.ToString());
        }

        /// <summary>
        /// Booleans are joined as 1 and 0, so (true, false) stores "1;0".
        /// </summary>
        public void AddParameter(string inKey, params bool[] inValue)
        {
            StringBuilder StrValue = new StringBuilder();
            foreach (bool str in inValue)
            {
                string myStrVal = str ? "1" : "0";
                StrValue.Append(myStrVal + kSubElementSeparator);
            }

            StrValue.Remove(StrValue.Length - 1, 1);
            AddParameter(inKey, StrValue.ToString());
        }

        /// <summary>
        /// Stores an empty value. A key already present in any letter case makes Dictionary.Add
        /// throw.
        /// </summary>
        public void AddParameter(string inKey)
        {
            ParameterList.Add(inKey, string.Empty);
        }

        /// <summary>
        /// Every other AddParameter overload ends here. A null value becomes an empty string, and a
        /// duplicate key throws ArgumentException instead of replacing the value.
        /// </summary>
        public void AddParameter(string inKey, string inValue)
        {
            if (inValue == null)
            {
                ParameterList.Add(inKey, string.Empty);
            }
            else
            {
                ParameterList.Add(inKey, inValue);
            }
        }

        public void AddParameter(string inKey, int inValue)
        {
            AddParameter(inKey, inValue.ToString(ProtocoleCulture));
        }

        public void AddParameter(string inKey, bool inValue)
        {
            // true becomes "1" and false becomes "0", which GetBoolParameter reads back.
            AddParameter(inKey, (Convert.ToInt32(inValue)).ToString());
        }

        public void AddParameter(string inKey, double inValue)
        {
            AddParameter(inKey, inValue.ToString(ProtocoleCulture));
        }

        public void AddParameter(string inKey, decimal inValue)
        {
            AddParameter(inKey, inValue.ToString(ProtocoleCulture));
        }

        public bool ParameterExists(string inKey){
            // This comparison is exact and case-sensitive, unlike the dictionary's own lookups, so
            // ParameterExists("mode") is false for a stored "Mode".
            return ParameterList.Count(it => it.Key == inKey) > 0;
        }

        /// <summary>
        /// For a missing key, TryGetValue sets the out value to null, so null is returned rather
        /// than the empty initial value.
        /// </summary>
        public string GetStrParameter(string inKey)
        {
            string value = "";
            ParameterList.TryGetValue(inKey, out value);
            return value;
        }

        /// <summary>
        /// Convert.ToInt32 turns a null value from a missing key into 0, and throws FormatException
        /// for text that is not an integer.
        /// </summary>
        public int GetIntParameter(string inKey)
        {
            return Convert.ToInt32(GetStrParameter(inKey), ProtocoleCulture);
        }

        /// <summary>
        /// Any non-zero integer reads as true. The stored value must be numeric, so "true" throws.
        /// </summary>
        public bool GetBoolParameter(string inKey)
        {
            return Convert.ToBoolean(GetIntParameter(inKey));
        }

        /// <summary>
        /// A missing key gives 0, as in GetIntParameter, and the invariant culture expects a period
        /// as the decimal separator.
        /// </summary>
        public double GetDoubleParameter(string inKey)
        {
            return Convert.ToDouble(GetStrParameter(inKey), ProtocoleCulture);
        }

        public decimal GetDecimalParameter(string inKey)
        {
            return Convert.ToDecimal(GetStrParameter(inKey), ProtocoleCulture);
        }

        public int Count()
        {
            return ParameterList.Count();
        }

        public void Clear()
        {
            ParameterList.Clear();
        }

        /// <summary>
        /// Setting an existing key replaces its value exactly as given, even null. A new key goes
        /// through AddParameter, which turns null into an empty string.
        /// </summary>
        public string this[string inKey]
        {
            set
            {
                if (_ParameterList.ContainsKey(inKey))
                {
                    _ParameterList[inKey] = value;

                }
                else
                {
                    AddParameter(inKey, value);
                }

            }
            get
            {
                return GetStrParameter(inKey);
            }
        }

        #region Convert To String Functions

        /// <summary>
        /// Builds ",key=value" for each entry in dictionary order, then drops the leading comma and
        /// wraps the result in braces: A="1" and B="x y" give {A=1,B='x y'}. An empty list returns
        /// an empty string with no braces.
        /// </summary>
        public string FormatParametersToString()
        {
            string strShort = String.Empty;

            foreach (KeyValuePair<string, string> strCurr in ParameterList)
            {
                if (strShort.Length > 0)
                {
                    if (strShort.Substring(strShort.Length - 2) == _StringDelimiter.ToString() + _StringDelimiter.ToString())
                    {
                        strShort += _StringDelimiter;
                    }
                }

                string strValue = strCurr.Value;

                //detect if we need to encloses the string in quotes
                if (strValue.IndexOfAny(kRequireQuoteCharacters) != kNotFound)
                {
                    strValue = _StringDelimiter + strValue + _StringDelimiter;
                }

                // Braces are removed after the quoting decision, so "x {y}" is written as 'x y'.
                if (strValue.IndexOfAny(kIllegalCharacters) != kNotFound)
                {
                    foreach (char ch in kIllegalCharacters)
                    {
                        strValue = strValue.Replace(ch.ToString(), string.Empty);
                    }
                }

                strShort = strShort + _FieldDelimiter + strCurr.Key + kKeyValueSeparator + strValue;
            }

            if (strShort != string.Empty)
            {
                strShort = kBlockBeginDelimiter + strShort.Remove(0, 1) + kBlockEndDelimiter;
            }

            return strShort;
        }

        #endregion

        #region Parsing / Desparsing

        /// <summary>
        /// Parses one block at a time and stores each as a new instance, so "{A=1}{B=2}" gives two
        /// instances. A parse that stops at an empty field leaves the text unchanged. Comparing
        /// against the previous text ends the loop in that case, because the same block would
        /// otherwise be parsed again without end.
        /// </summary>
        public static void ParseParameters(string inData, out List<PumpProtocol> outParameterBlocks)
        {
            string inputData = inData;
            PumpProtocol temp = new PumpProtocol();
            outParameterBlocks = new List<PumpProtocol>();
            string previousData = inputData;

            while (ParsePumpFormat(ref inputData, ref temp._ParameterList))
            {
                outParameterBlocks.Add(temp);
                temp = new PumpProtocol();
                if (inputData == previousData)
                {
                    break;
                }
                previousData = inputData;
            }
        }

        /// <summary>
        /// Splits a CSV string and returns an array of string
        /// </summary>
        /// <param name="inLine">String to be split</param>
        /// <param name="inFieldDelimiter">The delimiter to be used for splitting</param>
        /// <param name="inCleanFields">True to remove leading quotes and delimiters and surrounding spaces, false otherwise</param>
        /// <returns>The resulting array</returns>
        private static string[] SplitCSV(string inLine, string inFieldDelimiter, bool inCleanFields)
        {
            // TrimStart removes any leading run of these characters, so with cleaning on ",'x'"
            // becomes "x'". A key that begins with a quote or a parenthesis loses that character
            // too.
            char[] quotesToRemove = new char[] { '(', _DoubleQuoteStringDelimiter, _SingleQuoteStringDelimiter, _FieldDelimiter, _DoubleQuoteStringDelimiter, _SingleQuoteStringDelimiter, ')' };

            //Regex (may) require explicit line endings, so "$" pattern should explicitly match the line ending
            // For this reason we use multiline 

            RegexOptions TestOptions = RegexOptions.IgnoreCase | RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace;

            // Each match includes the delimiter before the field, so "a,b" yields "a" and ",b";
            // the cleaning trim removes that comma.
            string CsvSeparatorRegeX = "(?:^|" + inFieldDelimiter + ")(,(?:[^,]+|,,)*,|[^" + inFieldDelimiter + "]*)";
            Regex CsvLine = new Regex(CsvSeparatorRegeX, TestOptions);
            MatchCollection CurrentMatch = CsvLine.Matches(inLine);
            string[] Fields = new string[CurrentMatch.Count];

            int i = 0;
            foreach (Match match in CurrentMatch)
            {
                if (inCleanFields)
                    Fields[i++] = match.Groups[0].Value.TrimStart(quotesToRemove).Trim();
                else
                    Fields[i++] = match.Groups[0].Value.Trim(_SingleQuoteStringDelimiter).Trim();
            }

            return Fields;
        }

        /// <summary>
        /// Returns true with the field when the 1-based index names an existing field, and false
        /// with an empty string otherwise. The index must be 1 or more. The whole buffer is masked
        /// and split again on every call.
        /// </summary>
        private static bool GetCleanField(string inBufferData, int inFieldIndex, out string inFieldData)
        {
            bool inFieldDataOutOfRange = false;

            inBufferData = ReplaceCommaWithinStringWithDummyCharacter(inBufferData);

            //Regex (may) require explicit line endings, so "$" pattern should explicitly match the line ending
            //Multiline causes this to happen
            //So we will check if the line was empty or null to avoid any problems

            string[] InputProtocolData = SplitCSV(inBufferData, ",", true);

            inFieldData = string.Empty;
            if (InputProtocolData.Length != 0)
            {
                if (inFieldIndex <= InputProtocolData.Length)
                {
                    inFieldData = InputProtocolData[inFieldIndex - 1];  //because the fields returned are 1 based.
                    inFieldDataOutOfRange = true;
                }
            }

            return inFieldDataOutOfRange;
        }

        private static string ReplaceCommaWithinStringWithDummyCharacter(string inBufferData)
        {
            int index = 0;
            int stringStart = kNotFound;
            string subValue = inBufferData;
            char type = '\0';
            while (index < subValue.Length - 1)
            {
                if ((subValue[index] == _SingleQuoteStringDelimiter || subValue[index] == _DoubleQuoteStringDelimiter)) //Check if the char is a " or '
                {
                    if (stringStart == kNotFound)
                    {
                        stringStart = index;
                        type = subValue[index];
                    }
                }
                if (stringStart != kNotFound)
                {
                    if (subValue[index] == _FieldDelimiter)
                    {
                        subValue = subValue.Remove(index, 1);
                        subValue = subValue.Insert(index, _ReplaceFieldDelimiterChar.ToString());
                    }
                    else if (subValue[index] == kBlockBeginDelimiter)
                    {
                        subValue = subValue.Remove(index, 1);
                        subValue = subValue.Insert(index, _ReplaceBlockBeginChar.ToString());
                    }
                    else if (subValue[index] == kBlockEndDelimiter)
                    {
                        subValue = subValue.Remove(index, 1);
                        subValue = subValue.Insert(index, _ReplaceBlockEndChar.ToString());
                    }

                }
                // A quote closes the string only when followed by a comma, a closing brace or at the end, so an
                // embedded quote such as 'it''s' does not close it early.
                if (stringStart != kNotFound && subValue[index] == type)
                {
                    if (index != stringStart)
                    {
                        if (index == subValue.Length - 1 || index < subValue.Length - 1 && (subValue[index + 1] == _FieldDelimiter || subValue[index + 1] == kBlockEndDelimiter))
                        {
                            stringStart = kNotFound;
                        }
                    }
                }

                index++;
            }
            return subValue;
        }

        /// <summary>
        /// Fills inOutParamLst, which is cleared first or created if null, from the first braced
        /// block of inOutData. When a field holds the closing brace, everything up to and including
        /// that brace is cut from inOutData, so the next call starts at the following block.
        /// Returns true only if at least one pair was added. Empty text leaves the list untouched,
        /// and text lacking either brace returns false.
        /// </summary>
        protected static bool ParsePumpFormat(ref string inOutData, ref Dictionary<string, string> inOutParamLst)
        {
            if (inOutData != "")
            {
                if (inOutParamLst != null)
                {
                    inOutParamLst.Clear();
                }
                else
                {
                    inOutParamLst = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                }

                int index = 1;
                string fValue = "";

                bool blcontinue = true;

                if (inOutData.Contains(kBlockBeginDelimiter) && inOutData.Contains(kBlockEndDelimiter))
                {
                    // Fields are fetched from index 1 upward until one is empty, one holds the
                    // closing brace, or the index passes the last field.
                    while (blcontinue && GetCleanField(inOutData, index++, out fValue))
                    {
                        if (fValue != "")
                        {
                            if (fValue.StartsWith(kBlockBeginDelimiter.ToString()))
                            {
                                fValue = fValue.Remove(0, 1);
                            }

                            // Only the text before the first closing brace is kept: "A=1}{B=2}"
                            // keeps "A=1" and leaves "{B=2}" in inOutData for the next call.
                            if (fValue.Contains(kBlockEndDelimiter))
                            {
                                fValue = fValue.Remove(fValue.IndexOf(kBlockEndDelimiter));
                                blcontinue = false;
                                inOutData = inOutData.Remove(0, inOutData.IndexOf(kBlockEndDelimiter) + 1);
                            }

                            // Every non-empty field must contain '='; without one, IndexOf gives
                            // -1 and Substring throws.
                            string fKey = fValue.Substring(0, fValue.IndexOf(kKeyValueSeparator));

                            fValue = fValue.Remove(0, fValue.IndexOf(kKeyValueSeparator) + 1);
                            // One leading and one trailing single quote are stripped separately,
                            // so 'x' and 'x both give x.
                            if (!string.IsNullOrEmpty(fValue))
                            {
                                if (fValue.Substring(0, 1) == _StringDelimiter.ToString())
                                {
                                    fValue = fValue.Remove(0, 1);
                                }
                                if (fValue.Substring(fValue.Length - 1, 1) == _StringDelimiter.ToString())
                                {
                                    fValue = fValue.Remove(fValue.Length - 1, 1);
                                }
                            }

                            string sVal = fValue;
                            sVal = sVal.Replace(_ReplaceFieldDelimiterChar, _FieldDelimiter);
                            sVal = sVal.Replace(_ReplaceBlockBeginChar, kBlockBeginDelimiter);
                            sVal = sVal.Replace(_ReplaceBlockEndChar, kBlockEndDelimiter);
                            sVal = sVal.Replace(_StringDelimiter.ToString() + _StringDelimiter, _StringDelimiter.ToString());

                            // A key repeated within one block, in any letter case, makes Add
                            // throw.
                            inOutParamLst.Add(fKey, sVal);
                        }
                        else
                        {
                            blcontinue = false;
                        }

                        // A value that ends up empty also ends the loop once no comma is left in
                        // the data.
                        if (fValue == "" && !inOutData.Contains(","))
                        {
                            blcontinue = false;
                        }

                    }
                }

                if (inOutParamLst.Count > 0)
                {
                    return true;
                }
            }
            return false;
        }

        #endregion

        /// <summary>
        /// Reverses the list overloads of AddParameter: "1;2;3" gives ["1","2","3"]. Null or empty
        /// input gives an empty list, and an empty element between two separators is kept.
        /// </summary>
        public List<string> ParseMultipleValueKeys(string inValues)
        {
            List<string> outStrings = new List<string>();
            if (!string.IsNullOrEmpty(inValues))
            {
                outStrings.AddRange(inValues.Split(kSubElementSeparator).Select(i => i));
            }

            return outStrings;
        }

    }
}

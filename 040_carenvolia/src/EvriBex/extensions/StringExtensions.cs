/*
 * String helpers for lenient number parsing, pattern checks, HTML line breaks, placeholder
 * replacement, truncation, character removal and wrapping text into lines of bounded length.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ca.renvolia.EvriBex.extensions
{
    public static class StringExtensions
    {
        #region public static methods

        public static decimal AsDecimal(this string str)
        {
            try
            {
                // Converts with the current culture; any conversion error yields 0.
                return Convert.ToDecimal(str);
            }
            catch (Exception)
            {
                return 0.00M;
            }
        }

        public static double AsDouble(this string str)
        {
            double retVal = 0;

            // TryParse leaves zero on failure, so unparsable or null text returns 0; AsInt works
            // the same way.
            double.TryParse(str, out retVal);

            return retVal;
        }

        public static int AsInt(this string str)
        {
            int retVal = 0;

            int.TryParse(str, out retVal);

            return retVal;
        }

        public static string AsHtml(this string str)
        {
            return "<pre>" + str.WithHtmlBreaks() + "</pre>";
        }

        public static bool IsAlpha(this string str)
        {
            try
            {
                // Needs at least one character, and each character must be a word character that
                // is neither a digit nor an underscore.
                return Regex.IsMatch(str, @"\A[^\W\d_]+\z");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool IsNumeric(this string str)
        {
            try
            {
                // Matches dot-grouped thousands with an optional comma decimal part: 1.234,5 and
                // 123 pass, but 1234 fails because more than three leading digits need a dot.
                return Regex.IsMatch(str, @"^[0-9]\d{0,2}(\.\d{3})*(,\d+)?$");
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static string MaxLength(this string str, int maxLength)
        {
            return (str.Length > maxLength) ? str.Substring(0, maxLength) : str;
        }

        public static String ParseByUppercase(this String str)
        {
            // Adds a space before each capital not followed by another capital: ParseByUppercase
            // becomes " Parse By Uppercase", with a leading space, and HTMLParser becomes "HTML
            // Parser".
            return Regex.Replace(str, "([A-Z])(?![A-Z])", " $1");
        }

        /// <summary>
        /// searches for variables in the string and replaces them with the values in the dictionary
        /// </summary>
        /// <param name="str"></param>
        /// <param name="parameterValueList"></param>
        /// <returns></returns>
        public static String ParseVariables(this String str, Dictionary<String, String> parameterValueList)
        {
            String retVal = str;
            foreach (KeyValuePair<String, String> kvp in parameterValueList)
            {
                // Keys are replaced in dictionary order, each on the output of earlier
                // replacements, so a value that contains a later key is replaced as well.
                retVal = retVal.Replace(kvp.Key, kvp.Value);
            }
            return retVal;
        }

        /// <summary>
        /// Cuts each line at the last delimiter within the limit. Without one, it cuts at the
        /// limit, or one character earlier plus a hyphen when hyphenate is set. With delimiter
        /// space and limit 10, "the quick brown fox" gives "the quick" and "brown fox". With limit
        /// 5 and hyphenation, "abcdefghijkl" gives "abcd-", "efgh-" and "ijkl". Empty input gives
        /// one empty line.
        /// </summary>
        public static String[] SplitByMaxLength(this String str, String delimiter, Int32 maxStringLength, Boolean hyphenate)
        {
            var lines = new List<String>();
            var line = str;

            do
            {
                String tempStr;
                if (line.Length > maxStringLength)
                {
                    tempStr = line.Substring(0, maxStringLength);
                    if (tempStr.LastIndexOf(delimiter) <= 0)
                    {
                        if (hyphenate)
                        {
                            tempStr = line.Substring(0, maxStringLength - 1) + "-";
                        }
                    }
                    else
                    {
                        // A delimiter at index 0 is handled as no delimiter, so each cut
                        // consumes text and the loop progresses.
                        tempStr = tempStr.Substring(0, tempStr.LastIndexOf(delimiter));
                    }
                    // The appended hyphen is not source text, so when the chunk no longer prefixes
                    // the line, one character less is consumed.
                    line = line.Substring(tempStr.Length - (line.StartsWith(tempStr, StringComparison.Ordinal) ? 0 : 1)).Trim();
                }
                else
                {
                    tempStr = line;
                    line = String.Empty;
                }
                lines.Add(tempStr.Trim());
            }
            while (!String.IsNullOrWhiteSpace(line));
            return lines.ToArray();
        }

        public static String StripCharacters(this String str, Char[] chars)
        {
            if (String.IsNullOrEmpty(str))
            {
                return str;
            }

            try
            {
                // The characters are escaped before being placed inside a regex class.
                String invalidRegStr = "[" + Regex.Escape(new string(chars)).Replace("]", @"\]").Replace("-", @"\-") + "]";
                // The characters a and - give the class [a\-]. An empty array gives [], which
                // Regex rejects by throwing.
                return Regex.Replace(str, invalidRegStr, String.Empty);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string WithHtmlBreaks(this string str)
        {
            // Null or blank text gives an empty string.
            return String.IsNullOrWhiteSpace(str) ? String.Empty : str.Replace(Environment.NewLine, @"<br />");
        }
        #endregion
    }
}

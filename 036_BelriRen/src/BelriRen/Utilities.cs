/*
 * Provides one text helper that strips accent marks.
 */
using System.Text;
using System.Globalization;

namespace BelriRen
{
    static class Utilities
    {
        /// <summary>
        /// FormD splits each accented letter into a base letter plus a non-spacing mark. The loop
        /// drops those marks and FormC recomposes the rest, so "café" becomes "cafe". Null text
        /// throws.
        /// </summary>
        internal static string RemoveDiacritics(string text)
        {
            string normalizedString = text.Normalize(NormalizationForm.FormD);
            StringBuilder stringBuilder = new StringBuilder();

            foreach (char c in normalizedString)
            {
                if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                {
                    stringBuilder.Append(c);
                }
            }

            return stringBuilder.ToString().Normalize(NormalizationForm.FormC);
        }
    }
}

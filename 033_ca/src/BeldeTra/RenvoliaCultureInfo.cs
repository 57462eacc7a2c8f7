/*
 * Makes sure a custom culture named by _culture exists, building it from the predefined en-PM
 * culture and region when missing. CreateCulture returns at once if the culture is already listed,
 * and otherwise reports success by checking the list again after the attempt.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace BeldeTra
{
    public class RenvoliaCultureInfo
    {
        public const string _culture = "en-pm";
        public const string _cultureName = "Renvolia Custom Settings";

        public bool CreateCulture()
        {
            if (CultureExist(_culture))
            {
                return true;
            }

            // Any exception from building or registering is swallowed, so the result comes only
            // from the recheck below.
            try
            {
                CultureInfo predefinedCulture = new CultureInfo("en-PM");
                RegionInfo predefinedRegion = new RegionInfo(predefinedCulture.Name);

                CultureAndRegionInfoBuilder cultureBuilder =
                    new CultureAndRegionInfoBuilder(_culture, CultureAndRegionModifiers.None);

                cultureBuilder.LoadDataFromCultureInfo(predefinedCulture);
                cultureBuilder.LoadDataFromRegionInfo(predefinedRegion);
                cultureBuilder.CultureEnglishName = _cultureName;
                cultureBuilder.CultureNativeName = _cultureName;
                cultureBuilder.Register();
            }
            catch (Exception)
            {
            }
            return CultureExist(_culture);
        }

        private static bool CultureExist(string cultureName)
        {
            // Compares names case-insensitively under the current culture, so "en-pm" matches
            // "EN-PM"; returns false when no installed culture matches.
            return
                new List<CultureInfo>(CultureInfo.GetCultures(CultureTypes.AllCultures))
                    .FirstOrDefault(
                        culture => string.Equals(culture.Name, cultureName, StringComparison.CurrentCultureIgnoreCase)) !=
                null;
        }
    }
}

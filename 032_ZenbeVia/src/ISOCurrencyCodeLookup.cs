/*
 * Translates between alphabetic currency codes and three-digit numeric codes using an in-memory
 * table of ISOCurrencyCode entries. The table lives in one static list shared by every instance.
 * The constructor fills that list the first time an instance is created, and later instances reuse
 * it. Two methods map a code to its number, returning either the stored string or an int. The
 * other two map a number to its code, padding or trimming the input to three characters first.
 * Each lookup scans the list in order and takes the first match, and an unmatched input returns an
 * empty string or -1 rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace ZenbeVia
{

    /// <summary>
    /// Instances hold no state of their own and all read the same static table, so only the first
    /// construction does real work.
    /// </summary>
    public class ISOCurrencyCodeLookup
    {
        /// <summary>
        /// Starts as an empty list so that LoadCurrencies sees a count of zero on first
        /// construction. LoadCurrencies then replaces this list with a new populated one rather
        /// than adding to it. The field is internal and static, so code anywhere in the assembly
        /// sees the same table, and if it is ever emptied the next constructor call rebuilds it.
        /// </summary>
        internal static List<ISOCurrencyCode> iSOCurrencies = new List<ISOCurrencyCode>();

        /// <summary>
        /// Makes sure the shared table is filled before any lookup on this instance runs. Once the
        /// table has been built, this call finds a non-empty list and does nothing.
        /// </summary>
        public ISOCurrencyCodeLookup()
        {
            LoadCurrencies(); 
        }

        /// <summary>
        /// Returns the numeric code exactly as stored, keeping leading zeros: a stored "008" comes
        /// back as "008", not "8". The match on the alphabetic code uses ordinal, case-sensitive
        /// equality, so a lowercase code finds nothing.
        /// </summary>
        public string FindNumberAsString(string lookupCode)
        {
            // If two entries ever shared a code, FirstOrDefault would return the one that appears
            // earlier in the table.
            ISOCurrencyCode currency = iSOCurrencies.FirstOrDefault(x => x.currencyCode == lookupCode);
                      
            if (currency == null)
            {
                // An unknown code yields an empty string rather than null, so a caller that tests
                // for null never detects a miss.
                return String.Empty;
            }

            return currency.currencyNumber;
        }

        /// <summary>
        /// Uses the same lookup as FindNumberAsString but parses the stored number, so a stored
        /// "008" yields 8. The value -1 stands for both an unknown code and a stored number that
        /// fails to parse, and callers cannot tell the two apart.
        /// </summary>
        public int FindNumberAsInt(string lookupCode)
        {
            ISOCurrencyCode currency = iSOCurrencies.FirstOrDefault(x => x.currencyCode == lookupCode);
            // Defaults to -1 so that a code with no match reaches the return with this value
            // unchanged.
            int retVal = -1;

            if (currency != null)
            {
                // int.TryParse writes 0 to its out argument when it fails, overwriting the -1 set
                // above. Resetting to -1 here keeps 0 from being returned for a number that can't
                // be parsed.
                if (!int.TryParse(currency.currencyNumber, out retVal))
                {
                    retVal = -1;
                }
            }

            return retVal;
        }

        /// <summary>
        /// Maps a numeric code given as text to its alphabetic code. Input of any length other than
        /// three is normalised to exactly three characters before matching. Nothing guards against
        /// null, so a null argument throws at the Length check. An unmatched number returns an
        /// empty string.
        /// </summary>
        public string FindCodeFromString(string number)
        {
            if (number.Length != 3)
            {
                // Left-pads with zeros and then keeps the last three characters. "8" becomes
                // "0008" and then "008"; "1234" becomes "0001234" and then "234", dropping the
                // leading digit; "" becomes "000". Input that is already three characters long is
                // matched as given, even if it contains spaces or letters.
                number = "000" + number;
                number = number.Substring(number.Length-3);
            }
            ISOCurrencyCode currency = null;
            try
            {
                // Unlike FirstOrDefault, First throws InvalidOperationException when nothing
                // matches. The catch below turns that exception, and any other, into a null
                // result.
                currency = iSOCurrencies.First(x => x.currencyNumber == number);
            }
            catch { currency = null; }

            // currency can only be null here by way of the catch, because First either returns a
            // match or throws.
            if (currency == null)
            { 
                return String.Empty; 
            }

            return currency.currencyCode;
        }

        /// <summary>
        /// Integer form of FindCodeFromString: the number is always padded and trimmed, so 8
        /// searches for "008" and 1234 searches for "234". A negative number keeps its sign inside
        /// the last three characters. For example, -5 gives "000-5" and then "0-5", which matches
        /// no entry in the table.
        /// </summary>
        public string FindCodeFromInt(int number)
        {
            string searchNumber = "000" + number.ToString();
            searchNumber = searchNumber.Substring(searchNumber.Length - 3);
            // The comparison is exact and ordinal, so the padded form must equal the stored
            // three-digit string character for character; this is why padding happens before the
            // search.
            ISOCurrencyCode currency = iSOCurrencies.FirstOrDefault(x => x.currencyNumber == searchNumber);

            if (currency == null)
            {
                return String.Empty;
            }

            return currency.currencyCode;
        }

        /// <summary>
        /// Fills the shared table only when the list is empty, so constructing many instances does
        /// not duplicate entries.
        /// </summary>
        private void LoadCurrencies()
        {
            // This empty check makes repeated construction harmless; without it, every new
            // instance would rebuild and replace the list.
            if (iSOCurrencies.Count == 0)
            {
                // Assigns a new list to the static field, so a reference to the old empty list
                // obtained earlier stays empty. Each entry is built from an uppercase three-letter
                // code, a three-character number string with leading zeros kept (such as "008"),
                // and a descriptive name. The leading zeros match the padded form produced by the
                // number-to-code lookups. The lookups here never read the name.
                iSOCurrencies = new List<ISOCurrencyCode>()
                {
                    new ISOCurrencyCode("AED", "784", "United Arab Emirates dirham"),
                    new ISOCurrencyCode("AFN", "971", "Afghan afghani"),
                    new ISOCurrencyCode("ALL", "008", "Albanian lek"),
                    new ISOCurrencyCode("AMD", "051", "Armenian dram"),
                    new ISOCurrencyCode("ANG", "532", "Netherlands Antillean guilder"),
                    new ISOCurrencyCode("AOA", "973", "Angolan kwanza"),
                    new ISOCurrencyCode("ARS", "032", "Argentine peso"),
                    new ISOCurrencyCode("AUD", "036", "Australian dollar"),
                    new ISOCurrencyCode("AWG", "533", "Aruban florin"),
                    new ISOCurrencyCode("AZN", "944", "Azerbaijani manat"),
                    new ISOCurrencyCode("BAM", "977", "Bosnia and Herzegovina convertible mark"),
                    new ISOCurrencyCode("BBD", "052", "Barbados dollar"),
                    new ISOCurrencyCode("BDT", "050", "Bangladeshi taka"),
                    new ISOCurrencyCode("BGN", "975", "Bulgarian lev"),
                    new ISOCurrencyCode("BHD", "048", "Bahraini dinar"),
                    new ISOCurrencyCode("BIF", "108", "Burundian franc"),
                    new ISOCurrencyCode("BMD", "060", "Bermudian dollar"),
                    new ISOCurrencyCode("BND", "096", "Brunei dollar"),
                    new ISOCurrencyCode("BOB", "068", "Boliviano"),
                    new ISOCurrencyCode("BOV", "984", "Bolivian Mvdol"),
                    new ISOCurrencyCode("BRL", "986", "Brazilian real"),
                    new ISOCurrencyCode("BSD", "044", "Bahamian dollar"),
                    new ISOCurrencyCode("BTN", "064", "Bhutanese ngultrum"),
                    new ISOCurrencyCode("BWP", "072", "Botswana pula"),
                    new ISOCurrencyCode("BYN", "933", "Belarusian ruble"),
                    new ISOCurrencyCode("BZD", "084", "Belize dollar"),
                    new ISOCurrencyCode("CAD", "124", "Canadian dollar"),
                    new ISOCurrencyCode("CDF", "976", "Congolese franc"),
                    new ISOCurrencyCode("CHE", "947", "WIR\u00A0euro"),
                    new ISOCurrencyCode("CHF", "756", "Swiss franc"),
                    new ISOCurrencyCode("CHW", "948", "WIR\u00A0franc"),
                    new ISOCurrencyCode("CLF", "990", "Unidad de Fomento"),
                    new ISOCurrencyCode("CLP", "152", "Chilean peso"),
                    new ISOCurrencyCode("COP", "170", "Colombian peso"),
                    new ISOCurrencyCode("COU", "970", "Unidad de Valor Real"),
                    new ISOCurrencyCode("CRC", "188", "Costa Rican colon"),
                    new ISOCurrencyCode("CUC", "931", "Cuban convertible peso"),
                    new ISOCurrencyCode("CUP", "192", "Cuban peso"),
                    new ISOCurrencyCode("CVE", "132", "Cape Verdean escudo"),
                    new ISOCurrencyCode("CZK", "203", "Czech koruna"),
                    new ISOCurrencyCode("DJF", "262", "Djiboutian franc"),
                    new ISOCurrencyCode("DKK", "208", "Danish krone"),
                    new ISOCurrencyCode("DOP", "214", "Dominican peso"),
                    new ISOCurrencyCode("DZD", "012", "Algerian dinar"),
                    new ISOCurrencyCode("EGP", "818", "Egyptian pound"),
                    new ISOCurrencyCode("ERN", "232", "Eritrean nakfa"),
                    new ISOCurrencyCode("ETB", "230", "Ethiopian birr"),
                    new ISOCurrencyCode("EUR", "978", "Euro"),
                    new ISOCurrencyCode("FJD", "242", "Fiji dollar"),
                    new ISOCurrencyCode("FKP", "238", "Falkland Islands pound"),
                    new ISOCurrencyCode("GBP", "826", "Pound sterling"),
                    new ISOCurrencyCode("GEL", "981", "Georgian lari"),
                    new ISOCurrencyCode("GHS", "936", "Ghanaian cedi"),
                    new ISOCurrencyCode("GIP", "292", "Gibraltar pound"),
                    new ISOCurrencyCode("GMD", "270", "Gambian dalasi"),
                    new ISOCurrencyCode("GNF", "324", "Guinean franc"),
                    new ISOCurrencyCode("GTQ", "320", "Guatemalan quetzal"),
                    new ISOCurrencyCode("GYD", "328", "Guyanese dollar"),
                    new ISOCurrencyCode("HKD", "344", "Hong Kong dollar"),
                    new ISOCurrencyCode("HNL", "340", "Honduran lempira"),
                    new ISOCurrencyCode("HTG", "332", "Haitian gourde"),
                    new ISOCurrencyCode("HUF", "348", "Hungarian forint"),
                    new ISOCurrencyCode("IDR", "360", "Indonesian rupiah"),
                    new ISOCurrencyCode("ILS", "376", "Israeli new shekel"),
                    new ISOCurrencyCode("INR", "356", "Indian rupee"),
                    new ISOCurrencyCode("IQD", "368", "Iraqi dinar"),
                    new ISOCurrencyCode("IRR", "364", "Iranian rial"),
                    new ISOCurrencyCode("ISK", "352", "Icelandic króna"),
                    new ISOCurrencyCode("JMD", "388", "Jamaican dollar"),
                    new ISOCurrencyCode("JOD", "400", "Jordanian dinar"),
                    new ISOCurrencyCode("JPY", "392", "Japanese yen"),
                    new ISOCurrencyCode("KES", "404", "Kenyan shilling"),
                    new ISOCurrencyCode("KGS", "417", "Kyrgyzstani som"),
                    new ISOCurrencyCode("KHR", "116", "Cambodian riel"),
                    new ISOCurrencyCode("KMF", "174", "Comoro franc"),
                    new ISOCurrencyCode("KPW", "408", "North Korean won"),
                    new ISOCurrencyCode("KRW", "410", "South Korean won"),
                    new ISOCurrencyCode("KWD", "414", "Kuwaiti dinar"),
                    new ISOCurrencyCode("KYD", "136", "Cayman Islands dollar"),
                    new ISOCurrencyCode("KZT", "398", "Kazakhstani tenge"),
                    new ISOCurrencyCode("LAK", "418", "Lao kip"),
                    new ISOCurrencyCode("LBP", "422", "Lebanese pound"),
                    new ISOCurrencyCode("LKR", "144", "Sri Lankan rupee"),
                    new ISOCurrencyCode("LRD", "430", "Liberian dollar"),
                    new ISOCurrencyCode("LSL", "426", "Lesotho loti"),
                    new ISOCurrencyCode("LYD", "434", "Libyan dinar"),
                    new ISOCurrencyCode("MAD", "504", "Moroccan dirham"),
                    new ISOCurrencyCode("MDL", "498", "Moldovan leu"),
                    new ISOCurrencyCode("MGA", "969", "Malagasy ariary"),
                    new ISOCurrencyCode("MKD", "807", "Macedonian denar"),
                    new ISOCurrencyCode("MMK", "104", "Myanmar kyat"),
                    new ISOCurrencyCode("MNT", "496", "Mongolian tögrög"),
                    new ISOCurrencyCode("MOP", "446", "Macanese pataca"),
                    new ISOCurrencyCode("MRU", "929", "Mauritanian ouguiya"),
                    new ISOCurrencyCode("MUR", "480", "Mauritian rupee"),
                    new ISOCurrencyCode("MVR", "462", "Maldivian rufiyaa"),
                    new ISOCurrencyCode("MWK", "454", "Malawian kwacha"),
                    new ISOCurrencyCode("MXN", "484", "Mexican peso"),
                    new ISOCurrencyCode("MXV", "979", "Mexican Unidad de Inversion"),
                    new ISOCurrencyCode("MYR", "458", "Malaysian ringgit"),
                    new ISOCurrencyCode("MZN", "943", "Mozambican metical"),
                    new ISOCurrencyCode("NAD", "516", "Namibian dollar"),
                    new ISOCurrencyCode("NGN", "566", "Nigerian naira"),
                    new ISOCurrencyCode("NIO", "558", "Nicaraguan córdoba"),
                    new ISOCurrencyCode("NOK", "578", "Norwegian krone"),
                    new ISOCurrencyCode("NPR", "524", "Nepalese rupee"),
                    new ISOCurrencyCode("NZD", "554", "New Zealand dollar"),
                    new ISOCurrencyCode("OMR", "512", "Omani rial"),
                    new ISOCurrencyCode("PAB", "590", "Panamanian balboa"),
                    new ISOCurrencyCode("PEN", "604", "Peruvian sol"),
                    new ISOCurrencyCode("PGK", "598", "Papua New Guinean kina"),
                    new ISOCurrencyCode("PHP", "608", "Philippine peso[10]"),
                    new ISOCurrencyCode("PKR", "586", "Pakistani rupee"),
                    new ISOCurrencyCode("PLN", "985", "Polish złoty"),
                    new ISOCurrencyCode("PYG", "600", "Paraguayan guaraní"),
                    new ISOCurrencyCode("QAR", "634", "Qatari riyal"),
                    new ISOCurrencyCode("RON", "946", "Romanian leu"),
                    new ISOCurrencyCode("RSD", "941", "Serbian dinar"),
                    new ISOCurrencyCode("CNY", "156", "Renminbi[11]"),
                    new ISOCurrencyCode("RUB", "643", "Russian ruble"),
                    new ISOCurrencyCode("RWF", "646", "Rwandan franc"),
                    new ISOCurrencyCode("SAR", "682", "Saudi riyal"),
                    new ISOCurrencyCode("SBD", "090", "Solomon Islands dollar"),
                    new ISOCurrencyCode("SCR", "690", "Seychelles rupee"),
                    new ISOCurrencyCode("SDG", "938", "Sudanese pound"),
                    new ISOCurrencyCode("SEK", "752", "Swedish krona"),
                    new ISOCurrencyCode("SGD", "702", "Singapore dollar"),
                    new ISOCurrencyCode("SHP", "654", "Saint Helena pound"),
                    new ISOCurrencyCode("SLE", "925", "Sierra Leonean leone"),
                    new ISOCurrencyCode("SLL", "694", "Sierra Leonean leone"),
                    new ISOCurrencyCode("SOS", "706", "Somali shilling"),
                    new ISOCurrencyCode("SRD", "968", "Surinamese dollar"),
                    new ISOCurrencyCode("SSP", "728", "South Sudanese pound"),
                    new ISOCurrencyCode("STN", "930", "São Tomé and Príncipe dobra"),
                    new ISOCurrencyCode("SVC", "222", "Salvadoran colón"),
                    new ISOCurrencyCode("SYP", "760", "Syrian pound"),
                    new ISOCurrencyCode("SZL", "748", "Swazi lilangeni"),
                    new ISOCurrencyCode("THB", "764", "Thai baht"),
                    new ISOCurrencyCode("TJS", "972", "Tajikistani somoni"),
                    new ISOCurrencyCode("TMT", "934", "Turkmenistan manat"),
                    new ISOCurrencyCode("TND", "788", "Tunisian dinar"),
                    new ISOCurrencyCode("TOP", "776", "Tongan paʻanga"),
                    new ISOCurrencyCode("TRY", "949", "Turkish lira"),
                    new ISOCurrencyCode("TTD", "780", "Trinidad and Tobago dollar"),
                    new ISOCurrencyCode("TWD", "901", "New Taiwan dollar"),
                    new ISOCurrencyCode("TZS", "834", "Tanzanian shilling"),
                    new ISOCurrencyCode("UAH", "980", "Ukrainian hryvnia"),
                    new ISOCurrencyCode("UGX", "800", "Ugandan shilling"),
                    new ISOCurrencyCode("USD", "840", "United States dollar"),
                    new ISOCurrencyCode("USN", "997", "United States dollar"),
                    new ISOCurrencyCode("UYI", "940", "Uruguay Peso en Unidades Indexadas"),
                    new ISOCurrencyCode("UYU", "858", "Uruguayan peso"),
                    new ISOCurrencyCode("UYW", "927", "Unidad previsional"),
                    new ISOCurrencyCode("UZS", "860", "Uzbekistan sum"),
                    new ISOCurrencyCode("VED", "926", "Venezuelan digital bolívar"),
                    new ISOCurrencyCode("VES", "928", "Venezuelan sovereign bolívar"),
                    new ISOCurrencyCode("VND", "704", "Vietnamese đồng"),
                    new ISOCurrencyCode("VUV", "548", "Vanuatu vatu"),
                    new ISOCurrencyCode("WST", "882", "Samoan tala"),
                    new ISOCurrencyCode("XAF", "950", "CFA franc BEAC"),
                    new ISOCurrencyCode("XAG", "961", "Silver\u00A0(one\u00A0troy ounce)"),
                    new ISOCurrencyCode("XAU", "959", "Gold\u00A0(one\u00A0troy ounce)"),
                    new ISOCurrencyCode("XBA", "955", "European Composite Unit"),
                    new ISOCurrencyCode("XBB", "956", "European Monetary Unit"),
                    new ISOCurrencyCode("XBC", "957", "European Unit of Account 9"),
                    new ISOCurrencyCode("XBD", "958", "European Unit of Account 17"),
                    new ISOCurrencyCode("XCD", "951", "East Caribbean dollar"),
                    new ISOCurrencyCode("XDR", "960", "Special drawing rights"),
                    new ISOCurrencyCode("XOF", "952", "CFA franc BCEAO"),
                    new ISOCurrencyCode("XPD", "964", "Palladium\u00A0(one\u00A0troy ounce)"),
                    new ISOCurrencyCode("XPF", "953", "CFP franc"),
                    new ISOCurrencyCode("XPT", "962", "Platinum\u00A0(one\u00A0troy ounce),"),
                    new ISOCurrencyCode("XSU", "994", "SUCRE"),
                    new ISOCurrencyCode("XTS", "963", "Code reserved for testing"),
                    new ISOCurrencyCode("XUA", "965", "ADB Unit of Account"),
                    new ISOCurrencyCode("XXX", "999", "No currency"),
                    new ISOCurrencyCode("YER", "886", "Yemeni rial"),
                    new ISOCurrencyCode("ZAR", "710", "South African rand"),
                    new ISOCurrencyCode("ZMW", "967", "Zambian kwacha"),
                    new ISOCurrencyCode("ZWL", "932", "Zimbabwean dollar")
                };
            }
        }

    }
}

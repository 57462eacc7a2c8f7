using System;
using System.Linq;
using ca.renvolia.paymentprocessors.Ingenico;

namespace ca.renvolia.TablePay
{
    /// <summary>
    /// Groups the result-code translation between the Ingenico pay-at-table protocol and the
    /// Renvolia standard codes used by TablePay requests.
    /// </summary>
    internal static class TablePayUtilities
    {
        internal static class ResultCodeTranslation
        {
            // return status code to pass back to the POS
            // this method is primarily for propagating a result code from PayL to TablePay request process
            // this is so that we can convert any PayL source POSTERM_INTERFACES into TablePay result code.  This method assumes that ALL non-PayL results have already been translated into compatible PayL codes and response strings
            // NOTE: Please make sure that all external result codes are fully handled
            static internal string Translate(TablePayBase.POS_TERM_INTERFACES fromInterface, TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                // Dispatch is on the source interface first, then the target inside each helper.
                // An unknown source returns the code unchanged with an explanatory response text
                // rather than throwing.
                switch (fromInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return TranslateFromRenvoliaStandard(toInterface, sourceCode, out responseText);
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return TranslateFromIngenicoPAT(toInterface, sourceCode, out responseText);
                    default:
                        responseText = "Interface not implemented";
                        return sourceCode;
                }
            }

            private static string TranslateFromIngenicoPAT(TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                // The out parameter has to be assigned on every path. The same-interface and
                // unknown-target branches return with an empty response text.
                responseText = string.Empty;
                switch (toInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return TranslateFromIngenicoPATToRenvoliaStandard(sourceCode, out responseText);
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return sourceCode;
                    default:
                        // An unknown target returns this message as the code itself, not in
                        // responseText, so callers can receive a non-numeric code here.
                        return "Interface not implemented";
                }
            }

            /// <summary>
            /// Maps an Ingenico status to a standard ResultCodes value rendered as a decimal
            /// string. For example, "826" becomes "30" (ERROR_SERVERNOTFOUND) and "350" becomes
            /// "550" (ERROR_COMMUNICATION).
            /// </summary>
            private static string TranslateFromIngenicoPATToRenvoliaStandard(string sourceCode, out string responseText)
            {
                int index;
                // The TryParse result is ignored. Null, empty or non-numeric input leaves index at
                // 0, so it is reported as ERROR_UNSPECIFIED with the "Unknown error" text.
                int.TryParse(sourceCode, out index);

                responseText = string.Empty;
                // A source code of 0 lands in this error branch in this direction, while the
                // reverse translation sends SUCCESS out as "0".
                if (index == 0 || index == 101)
                {
                    //0 - Acquirer OR 101 - Cancelled
                    responseText = "Unknown error has occured";
                    return ((int)(ResultCodes.ERROR_UNSPECIFIED)).ToString();
                }
                else if (index >= 300 && index <= 399)
                {
                    // DIAL ERROR
                    responseText = "Unable to communicate with POS";
                    return ((int)(ResultCodes.ERROR_COMMUNICATION)).ToString();
                }
                else if (index >= 400 && index <= 499)
                {
                    // POSTMSG / DIAL ERROR
                    responseText = "Unable to communicate with POS";
                    return ((int)(ResultCodes.ERROR_COMMUNICATION)).ToString();
                }
                else if (index >= 600 && index <= 699)
                {
                    // INVALID REQUEST FROM US. THIS SHOULD NEVER HAPPEN.
                    responseText = "Request message invalid";
                    return ((int)(ResultCodes.ERROR_FORMATTING)).ToString();
                }
                else if ((index >= 800 && index <= 828) || index == 951)
                {
                    // Only 801, 808, 809, 810, 826 and 951 get a specific code. Every other value
                    // in 800-828 falls through to the default.
                    switch (index)
                    {
                        case 801: // - Invalid Server
                        case 826: // - EMPLOYEE NOT FOUND
                            responseText = "Invalid Server ID or Not Found";
                            return ((int)(ResultCodes.ERROR_SERVERNOTFOUND)).ToString();
                        case 808: // - Request does not have values filled when required
                            responseText = "Invalid Server ID";
                            // 808 maps to ERROR_NOTABLESFORSERVER even though the text reports an
                            // invalid server ID. The reverse translation sends both 32 and 42 to
                            // 808.
                            return ((int)(ResultCodes.ERROR_NOTABLESFORSERVER)).ToString();
                        case 809: // - No check or cannot find selected check
                        case 810: // - SERVICE NOT STARTED
                            responseText = "Check not found";
                            return ((int)(ResultCodes.ERROR_CHECKNOTFOUND)).ToString();
                        case 951:
                            responseText = "Table not found";
                            return ((int)(ResultCodes.ERROR_TABLENOTFOUND)).ToString();
                        case 802: // = CURRENCY NOT SET UP (Unused)
                        case 804: // = PREVIOUS CMD+R CASH DECLARED BUT NO CLOSE SESSION HAS BEEN PERFORMED (Unused. seem to only relate to Cash stuff)
                        case 805: // - Menu not found
                        case 806: // - PASSWORD OFF MAX CASH AND NO SALE FROM THIS EMPLOYEE SINCE LAST CLOSE SESSION WAS DONE
                        case 807: // = MOVED TO 698
                        case 811: // = PAYMENT NEEDS TO BE PART OF A RECEIPT
                        case 813: // = No tenders available
                        case 814: // - PASSWORD VALIDATION FAILED
                        case 815: // - no payment types?
                        case 816: // = no service or menu items available
                        case 817: // = MENU SET UP CODE WRONG FOR EMPLOYEE
                        case 818: // = CHECK ALREADY CLOSED FOR PAYMENT.
                        case 819: // - Service control cannot be found
                        case 820: // = ERROR CALLING AFIP
                        case 821: // = AFIP REJECTED CURRENT IMFORMATION
                        case 822: // = AFIP UNABLE TO CONNECT IN ALLOTED TIME
                        case 823: // = REQUEST FROM TERMINAL NOT A VALID EMPLOYEE
                        case 824: // = REJECTED FROM EJOURNAL NOT PROVIDED
                        case 825: // = INVALID SALE TYPE FOR THIS TERMINAL
                        case 827: // = AMOUNT DOES NOT MATCH

                        case 828: // = RECORD PRINTER ERROR
                        default:
                            responseText = string.Format("Unknown error {0}", sourceCode);
                            return ((int)(ResultCodes.ERROR_UNSPECIFIED)).ToString();
                    }
                }
                else if (index >= 829 && index <= 1418)
                {
                    responseText = string.Format("Unknown error {0}", sourceCode);
                    return ((int)(ResultCodes.ERROR_UNSPECIFIED)).ToString();
                }

                // Codes outside every listed range, such as 1-99, 500-599, 700-799 or above 1418,
                // return ERROR_UNSPECIFIED with an empty response text.
                return ((int)(ResultCodes.ERROR_UNSPECIFIED)).ToString();
            }

            /// <summary>
            /// Throws NotImplementedException for an unknown target, unlike the Ingenico path,
            /// which returns a message string.
            /// </summary>
            private static string TranslateFromRenvoliaStandard(TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                responseText = string.Empty;
                switch (toInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return sourceCode;
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return TranslateFromRenvoliaStandardToIngenicoPAT(sourceCode, out responseText);
                    default:
                        throw (new NotImplementedException("Interface not implemented"));
                }
            }

            /// <summary>
            /// Maps a standard ResultCodes value to an Ingenico status and fills responseText from
            /// the Ingenico status text lookup. For example, "40" becomes "951" (table not found).
            /// </summary>
            private static string TranslateFromRenvoliaStandardToIngenicoPAT(string sourceCode, out string responseText)
            {
                int index;
                // Unparsable input leaves index at 0, so it is sent as "0", the accepted status.
                int.TryParse(sourceCode, out index);

                responseText = string.Empty;
                // Several standard codes collapse onto 809 or 808, so translating to Ingenico and
                // back does not restore the original code. For example, 13 goes to 809 and comes
                // back as 10.
                switch (index)
                {
                    case ((int)ResultCodes.SUCCESS):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("0");
                        return "0"; // = ACCEPTED
                    case ((int)ResultCodes.ERROR_CHECKNOTFOUND):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("810");
                        return "810";
                    case ((int)ResultCodes.ERROR_CHECKSETTLED):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("856");
                        return "856"; // 856 - CHECK CLOSED.
                    case ((int)ResultCodes.ERROR_CHECKNOTASSIGNEDTOSERVER):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("809");
                        return "809"; //809 - NO CHECK OR CANNOT FIND SELECTED CHECK. no need to differentiate
                    case ((int)ResultCodes.ERROR_CHECKLOCKED):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("809");
                        return "809"; // 809 - NO CHECK OR CANNOT FIND SELECTED CHECK.
                    case ((int)ResultCodes.ERROR_SERVERNOTFOUND):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("801");
                        return "801"; // 801 - INVALID SERVER
                    case ((int)ResultCodes.ERROR_NOCHECKSFORSERVER):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("809");
                        return "809"; // 809 - NO CHECK OR CANNOT FIND SELECTED CHECK.
                    case ((int)ResultCodes.ERROR_NOTABLESFORSERVER):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("808");
                        return "808"; // 808 - INVALID SERVER ID - REQUEST DOES NOT HAVE VALUES FILLED WHEN REQUIRED. we always expect this info if we want list of tables
                    case ((int)ResultCodes.ERROR_TABLENOTFOUND):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("951");
                        return "951"; // 951 - TABLE NOT FOUND
                    case ((int)ResultCodes.ERROR_NOCHECKSFORTABLE):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("809");
                        return "809"; // 809 - NO CHECK OR CANNOT FIND SELECTED CHECK. Fine. There shouldnt be any check.
                    case ((int)ResultCodes.ERROR_TABLENOTASSIGNEDTOSERVER):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("808");
                        return "808"; // 808

                    case ((int)ResultCodes.ERROR_UNSPECIFIED):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("101");
                        return "101";
                    case ((int)ResultCodes.ERROR_TERMINALNOTCONFIGURED):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("829");
                        return "829";
                    case ((int)ResultCodes.ERROR_COMMUNICATION):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("404");
                        return "404";
                    case ((int)ResultCodes.ERROR_FORMATTING):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("601");
                        return "601";

                    case ((int)ResultCodes.SUCCESS_ACKNOWLEDGEMENT):
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("0");
                        return "0"; // = ACCEPTED

                    // Any other unlisted code, including the 400-series codes, returns "101"
                    // with the matching text for 101.
                    default:
                        responseText = Ingenico_PAT_ResponseCodes.StatusCodeText("101");
                        return "101";
                }
            }
        }
    }
}

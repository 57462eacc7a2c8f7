/*
 * Converts result codes between the INGENICO_PAT and RENVOLIA_STANDARD interfaces through
 * ResultCodeTranslation.Translate, which dispatches first on the source interface and then on the
 * target. Translating an interface to itself returns the code unchanged with empty text. Between
 * the two, each direction maps codes through a fixed table and sets responseText to a matching
 * message. Unsupported combinations are handled differently per source: an unknown source returns
 * the code as given, an unknown target from INGENICO_PAT returns a text message in place of a
 * code, and an unknown target from RENVOLIA_STANDARD throws.
 */
using System;

namespace ca.renvolia.TablePay
{
    internal static class TablePayUtilities
    {
        internal static bool BeginTablePayTransaction(string registerId, string terminalId, string invoiceNumber)
        {
            return true;
        }

        internal static bool CancelTablePayTransaction(string registerId, string terminalId, string invoiceNumber)
        {
            return true;
        }

        internal static bool CompleteTablePayTransaction(string registerId, string terminalId, string invoiceNumber)
        {
            return true;
        }

        internal static class ResultCodeTranslation
        {
            /// <summary>
            /// Example: Translate(INGENICO_PAT, RENVOLIA_STANDARD, "810", out text) returns the
            /// integer value of CheckNotFound as a string, with text "Check not found".
            /// </summary>
            internal static string Translate(TablePayBase.POS_TERM_INTERFACES fromInterface, TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                switch (fromInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return TranslateFromIngenicoPAT(toInterface, sourceCode, out responseText);
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return TranslateFromRenvoliaStandard(toInterface, sourceCode, out responseText);
                }

                responseText = "Interface not implemented";
                return sourceCode;
            }

            private static string TranslateFromIngenicoPAT(TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                responseText = string.Empty;
                switch (toInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return sourceCode;
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return TranslateFromIngenicoPATToRenvoliaStandard(sourceCode, out responseText);
                }

                // responseText stays empty on this path.
                return "Interface not implemented";
            }

            /// <summary>
            /// Maps terminal codes to the payment service's error codes by range. Unparseable input
            /// parses to 0 and so becomes InternalError, as does 101. Codes 300-499 become
            /// UnableToCommunicateWithPOS, and 600-699 become DataError. Codes 801, 808, 809, 810,
            /// 826 and 951 get specific mappings. Every other value, including the rest of 829-1418 and anything
            /// outside the listed ranges, becomes InternalError.
            /// </summary>
            private static string TranslateFromIngenicoPATToRenvoliaStandard(string sourceCode, out string responseText)
            {
                int.TryParse(sourceCode, out int intSourceCode);
                responseText = string.Empty;

                // validation - data specific..

                // errors
                if (intSourceCode == 0 || intSourceCode == 101) { responseText = "Unknown error has occured"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InternalError).ToString(); }
                // Example: "350" falls in this range and returns the value of
                // UnableToCommunicateWithPOS; the 400-499 line below gives the same result.
                if (intSourceCode >= 300 && intSourceCode <= 399) { responseText = "Unable to communicate with POS"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.UnableToCommunicateWithPOS).ToString(); }
                if (intSourceCode >= 400 && intSourceCode <= 499) { responseText = "Unable to communicate with POS"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.UnableToCommunicateWithPOS).ToString(); }
                if (intSourceCode >= 600 && intSourceCode <= 699) { responseText = "Request message invalid"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.DataError).ToString(); }
                // Codes 800-828 and 951 reach this switch.
                if ((intSourceCode >= 800 && intSourceCode <= 828) || intSourceCode == 951)
                {
                    // Inside this range, codes without their own case (800, 802-807, 811-825, 827
                    // and 828) fall to the default.
                    switch (intSourceCode)
                    {
                        case 801:
                        case 826: responseText = "Invalid Server ID or Not Found"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.ServerNotFound).ToString();
                        case 808: responseText = "Invalid Server ID"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InvalidServerID).ToString();
                        case 809:
                        case 810: responseText = "Check not found"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.CheckNotFound).ToString();
                        case 951: responseText = "Table not found"; return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InvalidTableNumber).ToString();
                        // The message echoes the original sourceCode string, not the parsed
                        // number.
                        default: responseText = string.Format("Unknown error {0}", sourceCode); return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InternalError).ToString();
                    }
                }

                // This range and the final return give the same code, but only this range sets a
                // message. A value such as 250 or 1500 returns InternalError with an empty
                // responseText.
                if (intSourceCode >= 829 && intSourceCode <= 1418) { responseText = string.Format("Unknown error {0}", sourceCode); return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InternalError).ToString(); }

                return ((int)ca.renvolia.TablePay.Status.POS_XXXError.InternalError).ToString();
            }

            private static string TranslateFromRenvoliaStandard(TablePayBase.POS_TERM_INTERFACES toInterface, string sourceCode, out string responseText)
            {
                responseText = string.Empty;
                switch (toInterface)
                {
                    case TablePayBase.POS_TERM_INTERFACES.INGENICO_PAT:
                        return TranslateFromRenvoliaStandardToIngenicoPAT(sourceCode, out responseText);
                    case TablePayBase.POS_TERM_INTERFACES.RENVOLIA_STANDARD:
                        return sourceCode;
                }

                // Unlike the INGENICO_PAT branch, an unsupported target throws here instead of
                // returning a message.
                throw new NotImplementedException("Interface not implemented");
            }

            private static string TranslateFromRenvoliaStandardToIngenicoPAT(string sourceCode, out string responseText)
            {
                // Unparseable input leaves intSourceCode at 0, which is then matched like any
                // other value.
                int.TryParse(sourceCode, out int intSourceCode);
                responseText = string.Empty;

                // Several service errors share one terminal code: four become 809 and two become
                // 808. A round trip need not return the starting value: terminal 809 becomes
                // CheckNotFound, which maps back to 810.
                switch (intSourceCode)
                {
                    // Each case fetches its text from StatusCodeText using the same code it
                    // returns, so the text and the code stay paired.
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.ServiceUnavailable: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("829"); return "829"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.UnableToCommunicateWithPOS: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("404"); return "404"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.CheckFoundButNotValid: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("809"); return "809"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.CheckNotPayable: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("809"); return "809"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.CheckNotFound: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("810"); return "810"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.CheckAlreadyPaid: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("856"); return "856"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.NoSales: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("809"); return "809"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.TableWithoutSales: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("809"); return "809"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.InvalidServerID: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("808"); return "808"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.ServerNotFound: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("801"); return "801"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.TableServerNotCheckServer: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("808"); return "808"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.InvalidTableNumber: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("951"); return "951"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.InternalError: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("101"); return "101"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.DataError: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("601"); return "601"; }
                    case (int)ca.renvolia.TablePay.Status.POS_XXXError.NoError: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("0"); return "0"; }
                    // An unmapped code returns "101" with the text for 101.
                    default: { responseText = ca.renvolia.paymentprocessors.Ingenico.Ingenico_PAT_ResponseCodes.StatusCodeText("101"); return "101"; }
                }
            }
        }
    }
}

/*
 * Maps numeric status codes to readable message text. Each code is a public string constant named
 * S_ followed by its number. StatusCodeText builds that name from the code it is given and reads
 * the constant by reflection, so a new code only becomes reachable when it follows the exact
 * S_<number> naming. Codes with no matching constant come back as "FAILED". The constants fall
 * into numeric ranges: serial and IP transport, tag format, point-of-sale errors, request
 * validation, batch handling, and a long run of interface, card and check errors from 1301 up.
 */
using System.Collections.Generic;

namespace ca.renvolia.paymentprocessors.Ingenico
{
    /// <summary>
    /// StatusCodeText looks these constants up by name, so every constant must stay public and keep
    /// the S_&lt;number&gt; form. A field renamed, given leading zeros or made non-public would no
    /// longer be found, and its code would read as "FAILED".
    /// </summary>
    public static class Ingenico_PAT_ResponseCodes
    {
        /// <summary>
        /// Code 0 maps to "SUCCESS": StatusCodeText("0") builds the name "S_0" and returns this
        /// text.
        /// </summary>
        public const string S_0 = "SUCCESS";
        /// <summary>
        /// 101 is the only entry below 300, so codes such as "102" or "201" find no field and
        /// resolve to "FAILED".
        /// </summary>
        public const string S_101 = "FATAL ERROR";
        /// <summary>
        /// The 301–305 group covers the serial link: opening the port, then send and receive
        /// failures and their timeouts.
        /// </summary>
        public const string S_301 = "UNABLE TO OPEN SERIAL PORT";
        public const string S_302 = "SERIAL SEND FAILED";
        public const string S_303 = "SERIAL RECEIVE FAILED";
        public const string S_304 = "SERIAL RECEIVE TIMEOUT";
        public const string S_305 = "SERIAL SEND TIMEOUT";
        /// <summary>
        /// The 401–406 group covers the network link in the same pattern as the serial group:
        /// socket setup, then send and receive failures and timeouts.
        /// </summary>
        public const string S_401 = "INVALID SERVER SOCKET";
        public const string S_402 = "SOCKET INIT FAILED";
        public const string S_403 = "IP SEND FAILED";
        public const string S_404 = "IP RECEIVE FAILED";
        public const string S_405 = "IP SEND TIMEOUT";
        public const string S_406 = "IP RECEIVE TIMEOUT";
        /// <summary>
        /// 601 and 602 report tag content that is invalid or does not fit its expected format.
        /// </summary>
        public const string S_601 = "INVALID TAG VALUES";
        public const string S_602 = "INVALID VALUE FOR FORMAT";
        /// <summary>
        /// From 801 on, the texts report point-of-sale problems such as servers, tables, checks,
        /// tenders and amounts, rather than transport failures.
        /// </summary>
        public const string S_801 = "INVALID SERVER ID";
        public const string S_802 = "INVALID SQL SERVER";
        public const string S_803 = "INVALID POS SERVER";
        public const string S_804 = "INVALID RESPONSE";
        public const string S_805 = "INVALID XML RESPONSE";
        public const string S_806 = "INVALID TENDER ID";
        public const string S_807 = "INVALID AMOUNT";
        public const string S_808 = "NO TABLES";
        public const string S_809 = "NO CHECK";
        /// <summary>
        /// 951 is declared among the 800s, but lookup is by field name, so its position has no
        /// effect. StatusCodeText("951") still returns "TABLE DOES NOT EXIST", and the 950s block
        /// further down has no second S_951.
        /// </summary>
        public const string S_951 = "TABLE DOES NOT EXIST";
        public const string S_810 = "CHECK DOES NOT EXIST";
        public const string S_811 = "INVALID CREDIT CARD";
        public const string S_812 = "INVALID EXPIRY DATE";
        public const string S_813 = "INVALID DEPARTMENT";
        public const string S_814 = "INVALID REQUEST";
        public const string S_815 = "INVALID GUEST CHECK";
        public const string S_816 = "INVALID PAYMENT SLIP";
        public const string S_817 = "INVALID PAYMENT RESP";
        public const string S_818 = "CLOSE TABLE FAILED";
        public const string S_819 = "INVALID TYPE OF SERVICE";
        public const string S_820 = "INVALID TERMINAL ID";
        public const string S_821 = "INVALID DLL RESPONSE";
        public const string S_822 = "DLL LOAD FAILED";
        public const string S_823 = "TOO MANY TABLES";
        public const string S_824 = "INVALID SERVER NAME";
        public const string S_825 = "INVALID TABLE COUNT";
        /// <summary>
        /// 826 has the same text as 801. Once a code has been turned into text the two cannot be
        /// told apart, so keep the numeric code wherever the difference matters.
        /// </summary>
        public const string S_826 = "INVALID SERVER ID";
        public const string S_827 = "GUEST CHECK TOO BIG";
        public const string S_828 = "INVALID CHECK BALANCE";
        /// <summary>
        /// From 829 many texts use mixed case. Text is returned exactly as written, so any
        /// comparison against these strings has to match the casing.
        /// </summary>
        public const string S_829 = "Unauthorized COM Term";
        public const string S_830 = "Someone Already Logged In";
        public const string S_831 = "Could Not Find Employee From Id";
        public const string S_832 = "Invalid Emp Password";
        public const string S_833 = "Invalid Mag Card";
        public const string S_834 = "Emp Logged On Other Term";
        public const string S_835 = "No One Logged In";
        public const string S_836 = "Already Clocked In";
        public const string S_837 = "To Many Shifts Today";
        public const string S_838 = "Invalid Jobcode For Emp";
        public const string S_839 = "Unknown Emp Clock In Error";
        public const string S_840 = "Not Clocked In";
        public const string S_841 = "Need To Checkout First";
        public const string S_842 = "Unknown Emp Clock Out Error";
        public const string S_843 = "No Checkout";
        public const string S_844 = "Already Checked out";
        public const string S_845 = "Invalid Queue";
        public const string S_846 = "Invalid Table";
        public const string S_847 = "Open Checks On Table";
        public const string S_848 = "Table Is Closed";
        public const string S_849 = "Only One Check Per Table Allowed";
        public const string S_850 = "Invalid Check";
        public const string S_851 = "Check Has Unordered Items";
        public const string S_852 = "Check Not Fully Tendered";
        public const string S_853 = "Invalid Payment";
        public const string S_854 = "No Local Printer";
        public const string S_855 = "Invalid Tender";
        public const string S_856 = "Check Is Closed";
        public const string S_857 = "Check Is Empty";
        public const string S_858 = "Emp Not Assigned To Drawer";
        public const string S_859 = "Emp Drawer Not Local";
        public const string S_860 = "Table Active On Other Term";
        public const string S_861 = "Invalid Item";
        public const string S_862 = "No Entry";
        public const string S_863 = "Invalid Order Mode";
        public const string S_864 = "Invalid Void Reason";
        public const string S_865 = "Invalid Entry";
        public const string S_866 = "Unavailable Item";
        public const string S_867 = "Invalid Mod Code";
        public const string S_868 = "Mod Not Auth For Parent Item";
        public const string S_869 = "Mod Reqs Not Met";
        public const string S_870 = "Item Is NOT Open Item";
        public const string S_871 = "Need More CC Info";
        public const string S_872 = "Emp Drawer Not Confirmed";
        public const string S_873 = "Jobcode Cannot Close Checks";
        public const string S_874 = "Bad CCTrack Info";
        public const string S_875 = "Illegal Declared Tips Amount";
        public const string S_876 = "Illegal Declared Cash Amount";
        public const string S_877 = "Table Not Found";
        public const string S_878 = "Table In Use";
        public const string S_879 = "No Local Cashier";
        public const string S_880 = "Emp Cannot Tender Cash";
        public const string S_881 = "Check Is Missing Items";
        public const string S_882 = "Check Has Pending Payments";
        public const string S_883 = "Check Is Full";
        public const string S_884 = "Could Not Print Back Off GiftCert";
        public const string S_885 = "Too Many Checks On Table";
        public const string S_886 = "Entry Already Selected";
        public const string S_887 = "Invalid Special Message";
        public const string S_888 = "Invalid Menu";
        /// <summary>
        /// There is no S_889. StatusCodeText("889") gets a null field, the GetValue call on it
        /// throws inside the try, and the result is "FAILED".
        /// </summary>
        public const string S_890 = "No Pivot Seating";
        public const string S_891 = "Too Many Seats";
        public const string S_892 = "Not Supported In QuickService";
        public const string S_893 = "Not Supported In TableService";
        public const string S_894 = "Cannot Adjust Finalized GiftCard";
        public const string S_895 = "Finalizing Gift Card";
        public const string S_896 = "Check Is From Previous Shift";
        public const string S_897 = "Employee Is CheckedOut";
        public const string S_898 = "Invalid Exception Modifier Group";
        public const string S_899 = "Not In Exception Modifier Group";
        /// <summary>
        /// 900 and 901 concern selecting and moving entries, and 902–905 concern comp and promotion
        /// lookups.
        /// </summary>
        public const string S_900 = "No Entries Selected";
        public const string S_901 = "No Entries Moved";
        public const string S_902 = "Invalid Comp Type";
        public const string S_903 = "Invalid Promotion";
        public const string S_904 = "Invalid Comp";
        public const string S_905 = "Invalid Promo";
        public const string S_906 = "FOHCOM Currently Busy";
        public const string S_907 = "FOHCOM Server Exception";
        public const string S_908 = "Check Has Payments Pending Signature Verification";
        public const string S_909 = "Invalid Parameter";
        public const string S_910 = "eFrequency Invalid Request";
        public const string S_911 = "eFrequency Invalid CardNumber";
        public const string S_912 = "eFrequency Invalid Prefix";
        public const string S_913 = "eFrequency Require Manager Override";
        public const string S_914 = "eFrequency Unknown Error";
        /// <summary>
        /// 915–922 cover breaks and shift rules, and 923–930 are mostly password and mag card
        /// rules. 931–944 cover employee status, drawers, clock-outs and check-outs, and 945–948
        /// cover password states that must be set.
        /// </summary>
        public const string S_915 = "Manager Not Clocked In";
        public const string S_916 = "Illegal Break Type For Shift";
        public const string S_917 = "Illegal Combo Of Break And Paid ForShift";
        public const string S_918 = "Employee Cannot Break With Open Tables";
        public const string S_919 = "Employee On Break";
        public const string S_920 = "Invalid Break Type For Employee";
        public const string S_921 = "Employee Is Not On ABreak";
        public const string S_922 = "Enforced Break Times NotMet";
        public const string S_923 = "Password Has Non Numeric Chars";
        public const string S_924 = "System Not Setup To Use Passwords";
        public const string S_925 = "Password Is Less Than Min Length";
        public const string S_926 = "Password Is Greater Than Max Length";
        public const string S_927 = "Emp Is Magcard Only";
        public const string S_928 = "Manager Must Clockout";
        public const string S_929 = "Magcard Already InUse";
        public const string S_930 = "No Clear Password Rights";
        public const string S_931 = "Employee Is Terminated";
        public const string S_932 = "Employee Is Locked On Another Terminal";
        public const string S_933 = "Emp Currently Clocked In";
        public const string S_934 = "Emp Cannot Delete Clockout Emp Has NoShift";
        public const string S_935 = "Emp Not Scheduled To Work";
        public const string S_936 = "Emp Cannot Work Another Shift";
        public const string S_937 = "Emp Cannot Clock Out Yet";
        public const string S_938 = "Cannot Find Drawer For Employee";
        public const string S_939 = "Drawer Currently Assigned To Another Employee";
        public const string S_940 = "Emps Password Was Cleared But Password Provided";
        public const string S_941 = "Employee Is Checked In";
        public const string S_942 = "Need Manager To Checkout Emp";
        public const string S_943 = "No Delete Clockout Rights";
        public const string S_944 = "No Delete Checkout Rights";
        public const string S_945 = "Invalid Reset Password State";
        public const string S_946 = "Set Expired Password Required";
        public const string S_947 = "Set Cleared Password Required";
        public const string S_948 = "Set Uninit Password Required";
        /// <summary>
        /// 949–954 are general system failures: communication, initialization, too many print
        /// requests, the database connection and end-of-day setup.
        /// </summary>
        public const string S_949 = "COM ERROR";
        public const string S_950 = "POS INIT FAILED";
        public const string S_952 = "TOO MANY PRINT REQUESTS";
        public const string S_953 = "Database Connection Error";
        public const string S_954 = "EOD not set";
        /// <summary>
        /// 999 is a listed generic text and differs from the "FAILED" that StatusCodeText returns
        /// when no constant matches. A listed unknown code and an unlisted code therefore read
        /// differently.
        /// </summary>
        public const string S_999 = "Unknown error";
        /// <summary>
        /// 1001–1019 report incomplete or invalid terminal, server, payment, amount, batch and
        /// command data, format errors in responses, and missing or busy property and log
        /// configuration files.
        /// </summary>
        public const string S_1001 = "INSUFFICIENT TERMINAL INFO";
        public const string S_1002 = "INVALID TRANSACTION TYPE";
        public const string S_1003 = "INVALID SERVER INFORMATION";
        public const string S_1004 = "INSUFFICIENT POS INFORMATION";
        public const string S_1005 = "INSUFFICIENT PAYMENT INFORMATION";
        public const string S_1006 = "INVALID AMOUNT INFORMATION";
        public const string S_1007 = "INVALID PURCHASE AMOUNT";
        public const string S_1008 = "INVALID TGI PROPERTY";
        public const string S_1009 = "INVALID TENDER VALUE";
        public const string S_1010 = "FORMAT ERRORS IN RESPONSE";
        public const string S_1011 = "TGI PROPERTY FILE IN USE OR LOST";
        public const string S_1012 = "INVALID COMMAND";
        public const string S_1013 = "INSUFFICIENT BATCH INFORMATION";
        public const string S_1014 = "INCORRECT BATCH INFORMATION";
        public const string S_1015 = "INVALID MATCH FLAG";
        public const string S_1016 = "INVALID HOST RESPONSE CODE";
        public const string S_1017 = "INVALID DETAIL ITEM";
        public const string S_1018 = "INVALID DETAIL INFO";
        public const string S_1019 = "Log Configuration File Missing";
        /// <summary>
        /// 1201 is the only batch entry. Every code from 1202 to 1300 has no constant and resolves
        /// to "FAILED".
        /// </summary>
        public const string S_1201 = "BATCH EXCEPTION";
        public const string S_1301 = "public Error";
        public const string S_1302 = "Unable to load text files";
        /// <summary>
        /// From 1301 the texts are full sentences covering menu items, tenders, discounts, combo
        /// meals, check pickup, licensing and revenue centers, followed by credit authorization and
        /// interface errors.
        /// </summary>
        public const string S_1303 = "RES POS API is not compatible with the installed version of RES";
        public const string S_1304 = "The menu level passed to the function is out of range";
        public const string S_1305 = "Item passed was not found in the database";
        public const string S_1306 = "Menu Item Weight Missing from call";
        public const string S_1307 = "Invalid Major or Family Group Programming";
        public const string S_1308 = "Invalid Sales Itemizer";
        public const string S_1309 = "Item weight is too large";
        public const string S_1310 = "Multiple inclusive rates are not supported";
        public const string S_1311 = "Tender Media Not found";
        public const string S_1312 = "The level passed to the function does not match the definition information";
        public const string S_1313 = "Tender Requires a foreign currency amount";
        public const string S_1314 = "Tender definition is incomplete cannot find a type";
        public const string S_1315 = "Cannot void a Cash back or a personal check";
        public const string S_1316 = "Operation not permitted in Closed check edit mode";
        public const string S_1317 = "Payment is missing the amount";
        public const string S_1318 = "Payment amount must be rounded based on configuration";
        public const string S_1319 = "Tender Requires Credit Authorization. Payment Command indicates no electronic payment desired.";
        public const string S_1320 = "API Database Not Finished Downloading";
        public const string S_1321 = "No Default cash Tender media Found";
        public const string S_1322 = "Unable To add reference entry to this type of detail";
        public const string S_1323 = "Could Not Find the Employee In the Database";
        public const string S_1324 = "Could Not Find the Discount Service Charge In the Database";
        public const string S_1325 = "Could Not Find the Discount Service Charge Amount In the Database";
        public const string S_1326 = "No Menu Item Found In Detail To Add Item Discount";
        public const string S_1327 = "Discount is too large";
        public const string S_1328 = "Discount Is not an Item discount";
        public const string S_1329 = "This item is not a combo meal menu item it is not linked to any combo meal as a Combo Meal Menu Item";
        public const string S_1330 = "This item is not a combo meal main item it was not found in the main item group";
        public const string S_1331 = "This item is not a combo meal side item it was not found in the appropriate side group";
        public const string S_1332 = "The tender media type passed to the interface is not supported it must be a payment or service total";
        public const string S_1333 = "Discount Is not a subtotal discount";
        public const string S_1334 = "You cannot pickup a check when the check object already has a check open";
        public const string S_1335 = "The desired check is waiting for authorization";
        public const string S_1336 = "The desired check sequence is not valid";
        public const string S_1337 = "The desired revenue center is not valid";
        /// <summary>
        /// 1338–1340 concern client licensing. 1339 and 1340 describe calls that succeeded, so a
        /// non-zero code in this range does not by itself mean the operation failed.
        /// </summary>
        public const string S_1338 = "The RES API client is not licensed.";
        public const string S_1339 = "Call succeeded however the RES API client is in demo mode.";
        public const string S_1340 = "Call succeeded however the RES API client licensing is in grace period.";
        public const string S_1341 = "The table object passed was not found in the revenue center.";
        public const string S_1342 = "The employee passed was not an API employee.";
        public const string S_1343 = "The employee class could not be found in the emp status table.";
        public const string S_1344 = "The delayed order must be submitted on the current business date.";
        public const string S_1345 = "The delayed order submitted is not in the future.";
        public const string S_1346 = "The order type is either out of range or is not set to be active.";
        public const string S_1347 = "Unexpected condition detected";
        public const string S_1348 = "Invalid database object detected.";
        public const string S_1349 = "Invalid guest check structure detected.";
        public const string S_1350 = "Failed in totals posting routine.";
        public const string S_1351 = "Failed in tax calculation routine.";
        public const string S_1352 = "Number of detail items read from the database does not match the check total.";
        /// <summary>
        /// 1353–1373 cover credit authorization and card data checks, such as auth amount limits,
        /// declines, driver errors, expiry dates and the mod 10 check on the card number.
        /// </summary>
        public const string S_1353 = "Credit Auth Amount Exceeds Amount Due.";
        public const string S_1354 = "Zero Credit Auth Amount Not Allowed.";
        public const string S_1355 = "CA Response Unexpected Error See Log for error number.";
        public const string S_1356 = "CA Response Undefined Error.";
        public const string S_1357 = "Error Waiting For Credit Auth Response.";
        public const string S_1358 = "Unsupported Response from CA Driver.";
        public const string S_1359 = "Credit Authorization Tender Not Found.";
        public const string S_1360 = "Error Communicating To Credit Card Server.";
        public const string S_1361 = "Credit Authorization Not Enabled.";
        public const string S_1362 = "Error unable to initialize encryption support services";
        public const string S_1363 = "Error cannot add wrong number of Credit auth detail";
        public const string S_1364 = "The authorization is asking for conditional approval the API cannot process the conditional approval";
        public const string S_1365 = "This credit authorization has been declined";
        public const string S_1366 = "This credit authorization has been set to an error state by the ca driver";
        public const string S_1367 = "This credit authorization can only be enterd by manual authorization at this time";
        public const string S_1368 = "The driver is asking for additional user information the API cannot process the drivers prompt";
        public const string S_1369 = "The teder media charge tip link cannot be found.";
        public const string S_1370 = "The credit card passed is not formatted correctly";
        public const string S_1371 = "The credit card expiration date is invalid";
        public const string S_1372 = "The credit card failed the mod 10 check";
        public const string S_1373 = "The credit card subsystem returned an error in the reply structure.";
        public const string S_1374 = "The interface name could not be found in the list of interfaces.";
        public const string S_1375 = "The device number is invalid.";
        public const string S_1376 = "public error.";
        public const string S_1377 = "Timed out waiting for an external response.";
        /// <summary>
        /// 1378–1382 relate to gift card handling, and 1383–1400 to the interface transport:
        /// configuration, sizes, binding, registration, timeouts and RPC errors.
        /// </summary>
        public const string S_1378 = "The Gift Card Tender is programmed to require credit authorization.";
        public const string S_1379 = "The gift card response does not match the transmitted request.";
        public const string S_1380 = "Gift Card version mismatch.";
        public const string S_1381 = "Gift Card not approved.";
        public const string S_1382 = "The gift card redemption item is not a tender.";
        public const string S_1383 = "Unknown interface error.";
        public const string S_1384 = "Invalid interface configuration.";
        public const string S_1385 = "Interface server name size error.";
        public const string S_1386 = "No interface data to transmit.";
        public const string S_1387 = "Interface data size error.";
        public const string S_1388 = "Interface binding error.";
        public const string S_1389 = "Interface id size error.";
        public const string S_1390 = "Interface not registered.";
        public const string S_1391 = "Invalid interface receive buffer.";
        public const string S_1392 = "Interface not active.";
        public const string S_1393 = "Interface server not active.";
        public const string S_1394 = "Interface resource error.";
        public const string S_1395 = "Interface OS resource error.";
        public const string S_1396 = "Interface public error.";
        public const string S_1397 = "Interface receive timeout.";
        public const string S_1398 = "Interface RPC error.";
        public const string S_1399 = "No interface name.";
        public const string S_1400 = "Interface name size error.";
        public const string S_1401 = "No check information lines programmed.";
        public const string S_1402 = "No free check information lines.";
        public const string S_1403 = "Request rejected.";
        /// <summary>
        /// 1404–1410 relate to stored value card handling, debit cash back and voucher reprints.
        /// </summary>
        public const string S_1404 = "Stored Value Card server not licensed.";
        public const string S_1405 = "A cash back cannot be entered for a non debit tender media record.";
        public const string S_1406 = "The Stored Value Card server could not be contacted.";
        public const string S_1407 = "The Stored Value Card transaction is missing its trace identifer.";
        public const string S_1408 = "Cannot reprint a voucher for a credit card that is not found on the check.";
        public const string S_1409 = "Cannot find the debit service charge cashback cannot be added to the check.";
        public const string S_1410 = "Stored Value Card Tender is not programmed for tips.";
        /// <summary>
        /// 1411–1418 are the highest codes. Anything above 1418, or a code written with leading
        /// zeros such as "0801", finds no field and returns "FAILED".
        /// </summary>
        public const string S_1411 = "Check open on system";
        public const string S_1412 = "INVALID PRINT RESPONSE";
        public const string S_1413 = "ALOHA PRINT FORMAT EXCEPTION";
        public const string S_1414 = "GET PAYMENT STATUS FAILED";
        public const string S_1415 = "This card has already been tendered (CAIF)";
        public const string S_1416 = "EDC Apply Pay Failed";
        public const string S_1417 = "EDC Print Receipt Failed";
        public const string S_1418 = "Invalid Customer Id";

        /// <summary>
        /// Turns a code given as text into its message by building the field name "S_" +
        /// statusCode. The match is exact: "801" gives "INVALID SERVER ID", but " 801", "801 " or
        /// "-1" build names that do not exist. A null statusCode concatenates as an empty string,
        /// so the name is "S_", which also has no field.
        /// </summary>
        public static string StatusCodeText(string statusCode)
        {
            try
            {
                // GetField with only a name searches public static and instance fields, which
                // includes these constants, and GetValue(null) reads a constant without an
                // instance. When no field matches, GetField returns null and GetValue throws, and
                // the empty catch below swallows that.
                return (string)(typeof(Ingenico_PAT_ResponseCodes).GetField("S_" + statusCode).GetValue(null));
            }
            catch {}

            // Reached only when the lookup threw, so "FAILED" stands for any code that has no
            // constant, whatever its number.
            return "FAILED";
        }
    }
}

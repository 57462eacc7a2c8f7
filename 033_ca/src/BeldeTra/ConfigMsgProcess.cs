/*
 * Answers configuration queries carried in a request table by writing a code and message into the
 * first row of a matching response table. The constructor stores both tables, and
 * ProcessMsgRequest reads action_type from the first request row to pick one handler; an unknown
 * action leaves the response untouched. Handlers read platform, service and app settings from the
 * database or the global setup. They reply with code 0 on success, 4 when no platforms match, and
 * 11 when a handler catches an exception. IsLocalMsgRequest must be set before dispatch for the
 * DLL registration action to reply.
 */
using PayLComm;
using ca.renvolia.SynoRex;
using System;
using System.Data;
using ZenbeVia;
using ca.renvolia.EvriBex;

namespace BeldeTra
{
    class ConfigMsgProcess
    {
        private dtsRequestRespone.tblRequestDataTable m_Request = null;
        private dtsRequestRespone.tblResponseDataTable m_Response = null;
        /// <summary>
        /// Only RegisterDll reads this; when it is false that action returns without writing any
        /// response.
        /// </summary>
        internal bool IsLocalMsgRequest = false;

        public ConfigMsgProcess(dtsRequestRespone.tblRequestDataTable dtRequest, dtsRequestRespone.tblResponseDataTable dtResponse)
        {
            m_Request = dtRequest;
            m_Response = dtResponse;
        }

        /// <summary>
        /// Both tables must already hold at least one row, since the dispatch and the handlers
        /// index row 0.
        /// </summary>
        internal void ProcessMsgRequest()
        {
            switch (m_Request[0].action_type)
            {
                case "00":
                    GetProviderList(m_Request[0].provider);
                    break;
                case "01":
                    GetPostingMode();
                    break;
                case "02":
                    RegisterDll(m_Request[0].provider);
                    break;
                case "03":
                    GetDedicateTermCshierFlag();
                    break;
                case "04":
                    GetConfigTransTimout();
                    break;
            }
        }


        /// <summary>
        /// Lists platforms whose platform_enable bitmask has the bit for the requested service: bit
        /// 0 for CRDB, bit 2 for GIFT and bit 1 for TABLEPAY.
        /// </summary>
        private void GetProviderList(String strServiceType)
        {
            /*
            * Result: Return list of providers registered in the configurations.
            */

            String strProvText = "";
            DataTable dtPlatforms = new DataTable();

            try
            {
                // The type is upper-cased, so its case does not matter; an unknown type leaves the
                // empty table in place and yields code 4, and a null type throws out of this
                // method because only a finally follows.
                switch (strServiceType.ToUpper())
                {
                    case "CRDB":
                        // For example, platform_enable 5 (binary 101) is listed for CRDB and GIFT
                        // but not for TABLEPAY.
                        dtPlatforms = DBServer.RunSelectSQL("SELECT platform_code, allow_cashback FROM tblPlatform WHERE platform_enable & POWER(2, 0) = POWER(2, 0)");

                        break;
                    case "GIFT":
                        dtPlatforms = DBServer.RunSelectSQL("SELECT platform_code, allow_cashback FROM tblPlatform WHERE platform_enable & POWER(2, 2) = POWER(2, 2)");
                        break;
                    case "TABLEPAY":
                        dtPlatforms = DBServer.RunSelectSQL("SELECT platform_code, allow_cashback FROM tblPlatform WHERE platform_enable & POWER(2, 1) = POWER(2, 1)");
                        break;
                }

                if (dtPlatforms.Rows.Count > 0)
                {
                    for (int inx = 0; inx < dtPlatforms.Rows.Count; inx++)
                    {
                        // Each platform becomes code|flag^ with flag 1 when cashback is allowed,
                        // so rows P1 (true) and GIFT-US (false) give P1|1^RALNEFEN|0^; the
                        // replacements report both GIFT-CAN and GIFT-US as RALNEFEN.
                        strProvText += (String)dtPlatforms.Rows[inx]["platform_code"] + "|" + (((Boolean)dtPlatforms.Rows[inx]["allow_cashback"] != false) ? "1" : "0") + "^";
                        strProvText = strProvText.Replace("GIFT-CAN", "RALNEFEN");
                        strProvText = strProvText.Replace("GIFT-US", "RALNEFEN");
                    }
                    m_Response[0].resp_code = "0";
                    m_Response[0].resp_msg = strProvText;
                }
                else
                {
                    m_Response[0].resp_code = "4";
                }
            }
            finally
            {
                dtPlatforms.Dispose();
            }
        }

        private void GetPostingMode()
        {
            /*
            * Result: Return posting mode in setup table
            */

            try
            {
                // Only an s_value of exactly 1 gives mode 1; any other string or a null lookup
                // gives 0, and a value that is not a string fails the cast and reports 11.
                Object oVal = DBServer.LookUpValue("SELECT s_value FROM tblServicesExt WHERE s_name ='PL_POSTMODE'");

                if (oVal != null)
                {
                    m_Response[0].resp_code = "0";
                    switch ((String)oVal)
                    {
                        case "1":
                            m_Response[0].resp_msg = "1";
                            break;
                        default:
                            m_Response[0].resp_msg = "0";
                            break;
                    }
                }
                else
                {
                    m_Response[0].resp_code = "0";
                    m_Response[0].resp_msg = "0";
                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
                m_Response[0].resp_code = "11";
            }
        }

        private void GetDedicateTermCshierFlag()
        {
            /*
            * Result: Return posting dedciacted term for cashier flag
            */

            try
            {
                Object oVal = DBServer.LookUpValue("SELECT future_flag FROM tblServiceOption WHERE service_type ='TABLEPAY'");

                if (oVal != null)
                {
                    m_Response[0].resp_code = "0";
                    // Only bit 0 of future_flag is returned, so 6 gives 0 and 7 gives 1.
                    m_Response[0].resp_msg = (((Int32)oVal & 1)).ToString();
                }
                else
                {
                    m_Response[0].resp_code = "0";
                    m_Response[0].resp_msg = "0";
                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
                m_Response[0].resp_code = "11";
            }
        }

        /// <summary>
        /// For local requests, compares the stored dll_version with the version passed in the
        /// provider field; a failing lookup is caught here, and the reply is code 0 with an empty
        /// message either way.
        /// </summary>
        private void RegisterDll(String strDllVersion)
        {
            Boolean bUpdate = false;

            try
            {
                if (IsLocalMsgRequest == false)
                    return;

                try
                {
                    Object oVal = DBServer.LookUpValue("SELECT dll_version FROM tblAppInfo");

                    if (oVal != DBNull.Value)
                    {
                        if ((String)oVal != strDllVersion)
                        {
                            bUpdate = true;
                        }
                    }
                }
                catch
                {
                    bUpdate = true;
                }

                m_Response[0].resp_code = "0";
                m_Response[0].resp_msg = "";
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
                m_Response[0].resp_code = "11";
            }
        }

        private void GetConfigTransTimout()
        {
            /*
            * Result: Return transaction timeout
            */

            try
            {
                // Provider names are matched case-sensitively, unlike in the provider list; any
                // provider other than CRDB or GIFTLOY writes nothing to the response.
                if (m_Request[0].provider == "CRDB")
                {
                    m_Response[0].resp_code = "0";
                    m_Response[0].resp_msg = GlobalParams.PAYLSetup.CrDbTransTimeOut.ToString();
                }
                else if (m_Request[0].provider == "GIFTLOY")
                {
                    m_Response[0].resp_code = "0";
                    m_Response[0].resp_msg = GlobalParams.PAYLSetup.GiftLoyaltyTransTimeOut.ToString();
                }
            }
            catch (Exception oEx)
            {
                Logger.WriteLog(oEx);
                m_Response[0].resp_code = "11";
            }
        }
    }
}

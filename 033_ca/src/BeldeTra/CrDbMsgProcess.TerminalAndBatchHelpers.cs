using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using ca.renvolia.SynoRex;

namespace BeldeTra
{
    /// <remarks>CrDbTransaction process messages: the terminal and batch helpers of ProcessMsgRequest.</remarks>
    internal partial class CrDbMsgProcess
    {
        private static object LookUp(string sql, params SqlParameter[] parameters)
        {
            using (SqlConnection cnn = DBServer.DBCnn)
            {
                cnn.Open();
                using (SqlCommand cmd = new SqlCommand(sql, cnn))
                {
                    cmd.Parameters.AddRange(parameters);
                    object value = cmd.ExecuteScalar();
                    return value is DBNull ? null : value;
                }
            }
        }

        /// <summary>
        /// The Renvolia transaction id of the approved sale that a return without TRANS_ID_TO_VOID
        /// refers to: the latest one of the same location and register for the same amount.
        /// </summary>
        private void GetReferenceID(ref string transId)
        {
            object value = LookUp("SELECT TOP 1 [payl_trans_id] FROM [tblResponse] WHERE [location]=@location AND [register]=@register AND [action_type]='00' AND [resp_code]='0' AND [processed_amt]=@amount ORDER BY [payl_trn_time] DESC",
                new SqlParameter("@location", m_Request[0].location),
                new SqlParameter("@register", m_Request[0].register),
                new SqlParameter("@amount", m_Request[0].amount.ToString(CultureInfo.InvariantCulture)));
            transId = value == null ? string.Empty : value.ToString();
        }

        /// <summary>
        /// Records how far the exchange with the processor got in the placeholder row of
        /// tblResponseFail, which the duplicate check reads.
        /// </summary>
        private void UpdateFailResponse(string message)
        {
            try
            {
                DBServer.ExecuteNonQuery("UPDATE [tblResponseFail] SET [resp_msg]=@message, [status_dt]=GETDATE() WHERE [payl_trans_id]=@paylTransId",
                    new[] { new SqlParameter("@message", message), new SqlParameter("@paylTransId", m_Request[0].payl_trans_id) });
            }
            catch (Exception ex)
            {
                Logger.WriteErrorLog("CrDbMsgProcess.UpdateFailResponse: " + ex.Message);
            }
        }

        /// <summary>The batch number of the terminal's latest transaction that has one, or null.</summary>
        private string GetBatchNumberFromLastTransaction()
        {
            object value = LookUp("SELECT TOP 1 [batch_no] FROM [tblResponse] WHERE [terminal_no]=@terminal AND [batch_no] IS NOT NULL AND [batch_no]<>'' ORDER BY [payl_trn_time] DESC",
                new SqlParameter("@terminal", (object)m_Request[0].terminal_no ?? DBNull.Value));
            return value == null ? null : value.ToString();
        }

        /// <summary>
        /// Action 28: the terminals that have approved transactions after their last batch close,
        /// as a comma-separated list in resp_msg.
        /// </summary>
        private void GetNotClosedTerminalList()
        {
            List<string> terminals = new List<string>();
            foreach (DataRow row in DBServer.RunSelectSQL("SELECT DISTINCT r.[terminal_no] FROM [tblResponse] r WHERE r.[resp_code]='0' AND r.[action_type] NOT IN ('51','58') AND r.[terminal_no] IS NOT NULL AND r.[payl_trn_time] > ISNULL((SELECT MAX(c.[payl_trn_time]) FROM [tblResponse] c WHERE c.[terminal_no]=r.[terminal_no] AND c.[action_type] IN ('51','58') AND c.[resp_code]='0'), '19000101')").Rows)
            {
                terminals.Add(Convert.ToString(row[0]));
            }
            m_Response[0].resp_code = ((int)RESP_CODE.NORMAL).ToString();
            m_Response[0].resp_msg = string.Join(",", terminals);
        }

        /// <summary>Action 51 for terminal ALL: closes the batch of every terminal.</summary>
        private void CloseAllTerminal(RenvoliaPlatform platform)
        {
            CloseEveryTerminal();
        }

        /// <summary>Action 58 for terminal ALL: the automatic close of every terminal.</summary>
        private void AutoCloseAllTerminal(RenvoliaPlatform platform)
        {
            CloseEveryTerminal();
        }

        /// <summary>
        /// Runs the request's close action (51 or 58) for each active terminal through ProcessMsgRequest, as a
        /// single terminal's close runs, and answers with the terminals whose close was approved or
        /// refused; the last close's details (batch, host text, receipts) stay in the response.
        /// </summary>
        private void CloseEveryTerminal()
        {
            List<string> closed = new List<string>();
            List<string> failed = new List<string>();
            foreach (DataRow row in DBServer.RunSelectSQL("SELECT [terminal_id] FROM [tblTerminal] WHERE [isDeleted]=0").Rows)
            {
                string terminal = Convert.ToString(row[0]);
                try
                {
                    m_Request[0].terminal_no = terminal;
                    m_Response[0].resp_code = ((int)RESP_CODE.SYS_ERROR).ToString();   // each close answers with its own code
                    ProcessMsgRequest();
                    (m_Response[0].resp_code == "0" ? closed : failed).Add(terminal);
                }
                catch (Exception ex)
                {
                    Logger.WriteErrorLog("CrDbMsgProcess.CloseEveryTerminal: " + terminal + ": " + ex.Message);
                    failed.Add(terminal);
                }
            }
            m_Response[0].resp_code = failed.Count == 0 ? ((int)RESP_CODE.NORMAL).ToString() : ((int)RESP_CODE.SYS_ERROR).ToString();
            m_Response[0].resp_msg = "Closed: " + string.Join(",", closed) + (failed.Count > 0 ? " Failed: " + string.Join(",", failed) : string.Empty);
        }

        /// <summary>Ends the processor program of the platform (action 52 and a cancelled SSL exchange).</summary>
        private void CloseProcesser(RenvoliaPlatform platformToClose)
        {
            Logger.WriteDebugLog("shutting down external processor " + platformToClose.ID);
            foreach (Process p in Process.GetProcessesByName(Path.GetFileNameWithoutExtension(platformToClose.FileName)).Concat(GlobalParams.MonoHostedProcesses(platformToClose.FileName)))
            {
                try
                {
                    p.Kill();
                }
                catch
                {
                }
            }
        }

        /// <summary>Voids a partial approval through the service port (the remote client does it).</summary>
        private bool AutoVoidPartialApproval()
        {
            return RemoteClient != null && RemoteClient.AutoVoidPartialApproval();
        }

        /// <summary>
        /// The date and time printed on a receipt: those that the processor sent when they can be
        /// read (yyyy/MM/dd, HH:mm:ss), else the time the service stored.
        /// </summary>
        private static void ParseDate(string transDate, string transTime, DateTime storedTime, out string date, out string time)
        {
            string[] dateFormats = { "dd/MM/yyyy", "yyyyMMdd", "yyMMdd", "MMddyy", "MM/dd/yyyy", "yyyy-MM-dd", "yyyy/MM/dd", "M/d/yy" };
            string[] timeFormats = { "HH:mm:ss", "HHmmss", "HH:mm", "HHmm", "hh:mm tt", "h:mm tt" };
            DateTime parsed;
            date = DateTime.TryParseExact((transDate ?? string.Empty).Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out parsed)
                ? parsed.ToString("yyyy/MM/dd") : storedTime.ToString("yyyy/MM/dd");
            time = DateTime.TryParseExact((transTime ?? string.Empty).Trim(), timeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out parsed)
                ? parsed.ToString("HH:mm:ss") : storedTime.ToString("HH:mm:ss");
        }
    }
}

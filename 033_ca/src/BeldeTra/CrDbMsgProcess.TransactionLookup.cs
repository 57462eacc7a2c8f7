/*
 * Looks up stored card transaction responses and copies their details into the processor's shared
 * m_Response and m_Request rows. One method searches with the auth-code query for a void; the
 * other searches by location, register and POS transaction id. Both take a connection from
 * DBServer.DBCnn, query through a tblResponseTableAdapter, report failures by setting resp_code on
 * the first response row, and dispose the adapter in a finally block. Only the first row of a
 * query result is copied, and m_Request and m_Response must already hold a first row.
 */
using System;
using BeldeTra.dtsRequestResponeTableAdapters;
using WelbeRioTool;



namespace BeldeTra
{
	/// <summary>
	/// This class implement credit debit card transaction message processor
	/// 
	/// </summary>
	internal partial class CrDbMsgProcess : IProcessorTrans
	{
        #region methoods

        /// <summary>
        /// Runs the auth-code query for TransID. The response is filled only when the caller passed
        /// null for dtTrans; a caller that passes a table gets the query result back through
        /// dtTrans and no response fields are set.
        /// </summary>
        internal void GetCrDbTransInfoByAuth(string TransID, ref dtsRequestRespone.tblResponseDataTable dtTrans)
        {
            Logger.WriteDebugLog("Enter getcrdbtransinfobyAuth");
            // this is for apply a void request

            // Set up the data adapters for the tables and open the connection
            BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter adpTrans = null;
            // True only when the caller supplied a table. It decides both whether the response is
            // filled and whether the finally block disposes dtTrans.
            bool bInputDataTableCreated = false;
            Logger.WriteDebugLog("1");
            try
            {
                // Validate all parameters
                if (string.IsNullOrEmpty(TransID))
                {
                    Logger.WriteDebugLog("2");
                    m_Response[0].resp_code = ((int)WelberioErrors.invalidReservTrnsID.ErrorCode.EnumValue).ToString();
                    return;
                }

                // A caller passing null is the case that fills the response below.
                if (dtTrans == null)
                {
                    bInputDataTableCreated = false;
                    dtTrans = new dtsRequestRespone.tblResponseDataTable();
                }
                else
                {
                    bInputDataTableCreated = true;
                }
                Logger.WriteDebugLog("3");

                // The adapter uses this connection, and the using block disposes it once the
                // lookup ends.
                using (System.Data.SqlClient.SqlConnection cnn = DBServer.DBCnn)
                {
                    Logger.WriteDebugLog("4");
                    adpTrans = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter();
                    adpTrans.Connection = cnn;
                    Logger.WriteDebugLog("5");

                    // dtTrans is reassigned to the table the adapter returns, so any table made or
                    // passed in above is not the one kept.
                    dtTrans = adpTrans.GetTransByAuthCode(TransID);

                    Logger.WriteDebugLog("void trans count: " + dtTrans.Count);
                    // When nothing matches, resp_code keeps whatever value it already had, and no
                    // response field is touched.
                    if (dtTrans.Count == 0)
                    {
                        if (m_Request[0].Istrans_id_to_voidNull())
                        {
                            m_Request[0].trans_id_to_void = "NA"; // just to free up request from null values, otherwise semantic error occurres
                        }
                        // AcceptChanges sets the request row's state to Unchanged, committing the
                        // edited value as its current one.
                        m_Request[0].AcceptChanges();
                    }
                    else
                    {
                        // For example, a null dtTrans with one matching row copies that row's
                        // invoice, provider id, date, time, card and amount, then forces resp_code
                        // to NoError.
                        if (!bInputDataTableCreated)
                        {
                            //We create the data table to cpy the data for building the response as gui method does
                            m_Response[0].invoice_no = dtTrans[0].Isinvoice_noNull() ? string.Empty : dtTrans[0].invoice_no;
                            m_Response[0].provider_trans_id = dtTrans[0].Isprovider_trans_idNull() ? string.Empty : dtTrans[0].provider_trans_id;
                            m_Response[0].trans_date = dtTrans[0].trans_date;
                            m_Response[0].trans_time = dtTrans[0].trans_time;
                            m_Response[0].card_type = dtTrans[0].card_type;
                            m_Response[0].card_no = dtTrans[0].card_no;
                            m_Response[0].processed_amt = dtTrans[0].processed_amt;
                            //we force the respnse code to not error
                            m_Response[0].resp_code = ((int)WelberioErrors.NoError.ErrorCode.EnumValue).ToString();
                            // we need to signal data set that a change has occured for rebuilding data row
                            m_Request[0].trans_id_to_void = dtTrans[0].welberio_trans_id;
                            // The found row's welberio_trans_id becomes the id to void on the
                            // request.
                            m_Request[0].AcceptChanges();
                            Logger.WriteDebugLog("response filled in");
                        }
                    }
                }
            }
            finally
            {
                if (adpTrans != null)
                {
                    adpTrans.Dispose();
                    adpTrans = null;
                }

                // When the caller passed null, the looked-up table is disposed here and the ref
                // argument comes back null. The caller then sees the result only through
                // m_Response and m_Request.
                if (!bInputDataTableCreated && dtTrans != null)
                {
                    dtTrans.Dispose();
                    dtTrans = null;
                }
            }
        }
        
        /// <summary>
        /// Finding the transaccion by the POS info
        /// </summary>
        internal void GetCrDbTransByPOSInfo(string LocationID, string RegisterID, string POSTransID, string ReqAmt)
        {
            
            
            // Matches by location, register and POS transaction id, and writes the found
            // transaction into m_Response[0]. Nothing is returned to the caller directly.
            BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter adpTrans = null;
            // Passed as the last query argument; it stays 0 in this method.
            int intTransactionMinutesLife = 0;

            // Created before the try block so that the finally block has a table to dispose even
            // on the early return below.
            dtsRequestRespone.tblResponseDataTable dtTrans=new dtsRequestRespone.tblResponseDataTable();
            try
            {
                // If any of the three keys is missing, the method fails with the same
                // invalidReservTrnsID code as a missing auth code, before a connection is opened.
                if (string.IsNullOrEmpty(LocationID) || string.IsNullOrEmpty(RegisterID) || 
                    string.IsNullOrEmpty(POSTransID))
                {
                    m_Response[0].resp_code = ((int)WelberioErrors.invalidReservTrnsID.ErrorCode.EnumValue).ToString();
                    return;
                }



                using (System.Data.SqlClient.SqlConnection cnn = DBServer.DBCnn)
                {
                    adpTrans = new BeldeTra.dtsRequestResponeTableAdapters.tblResponseTableAdapter();
                    adpTrans.Connection = cnn;

                    // Location, register and the POS transaction id narrow the search; the newest
                    // unacknowledged row found is used.
                    dtTrans = adpTrans.GetUnAckRespByLocRegTrans(LocationID, RegisterID, POSTransID, intTransactionMinutesLife);

                    //send error because it doesn't exist
                    if (dtTrans.Count == 0)
                    {
                        // An empty result is reported as transactionNotFound and leaves every
                        // other response field unchanged.
                        m_Response[0].resp_code = ((int)WelberioErrors.transactionNotFound.ErrorCode.EnumValue).ToString();
                        return;
                    }

                    // welberio_trans_id and terminal_no come from the current request, not from
                    // the found row. The remaining fields come from the first row, with a null
                    // provider_trans_id or invoice_no turned into an empty string.
                    m_Response[0].welberio_trans_id = m_Request[0].welberio_trans_id;
                    m_Response[0].terminal_no = m_Request[0].terminal_no;
                    m_Response[0].card_no = dtTrans[0].card_no;
                    m_Response[0].processed_amt = dtTrans[0].processed_amt;
                    m_Response[0].tip_amt = dtTrans[0].tip_amt;
                    m_Response[0].provider_trans_id =dtTrans[0].Isprovider_trans_idNull()? string.Empty:dtTrans[0].provider_trans_id;
                    m_Response[0].invoice_no = dtTrans[0].Isinvoice_noNull() ? string.Empty : dtTrans[0].invoice_no;
                    m_Response[0].card_exp_dt=dtTrans[0].card_exp_dt;
                    m_Response[0].trans_date = dtTrans[0].trans_date;
                    m_Response[0].trans_time = dtTrans[0].trans_time;
                    m_Response[0].card_entry_mode= dtTrans[0].card_entry_mode;
                    // card_code is derived from the stored card_type name through DBServer, while
                    // card_type itself is copied unchanged.
                    m_Response[0].card_code= DBServer.ClientCodeFromPayLinqCardName(dtTrans[0].card_type);
                    m_Response[0].card_type =dtTrans[0].card_type;
                    //we force the success code because we are sending the data back in this case
                    m_Response[0].resp_code = ((int)WelberioErrors.NoError.ErrorCode.EnumValue).ToString();
                }
            }
            finally
            {
                if (adpTrans != null)
                {
                    adpTrans.Dispose();
                    adpTrans = null;
                }

                // The table is disposed on the early-return paths as well, so the caller receives
                // the data only through m_Response.
                if (dtTrans != null)
                {
                    dtTrans.Dispose();
                    dtTrans = null;
                }

            }
        }

        #endregion      
   
    }
}

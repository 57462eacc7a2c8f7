namespace BeldeTra
{
    /// <summary>
    /// Legacy table payment (request type 30): a card transaction sent to the processor of the
    /// TablePay provider (TCPClientReq sets the provider), processed as ProcessMsgRequest("TABLEPAY");
    /// it also builds the receipts of a reposted TablePay transaction.
    /// </summary>
    internal class TablePayMsgProcess : CrDbMsgProcess
    {
        public TablePayMsgProcess(dtsRequestRespone.tblRequestDataTable dtRequest, dtsRequestRespone.tblResponseDataTable dtResponse)
            : base(dtRequest, dtResponse)
        {
        }
    }
}

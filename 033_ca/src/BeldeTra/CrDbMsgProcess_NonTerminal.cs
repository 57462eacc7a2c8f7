namespace BeldeTra
{
    /// <summary>
    /// Card processing for a provider that needs no payment terminal (PCCHARGE): the request goes
    /// to the provider's processor with empty terminal settings instead of a tblTerminal row.
    /// </summary>
    internal class CrDbMsgProcess_NonTerminal : CrDbMsgProcess
    {
        public CrDbMsgProcess_NonTerminal(dtsRequestRespone.tblRequestDataTable dtRequest, dtsRequestRespone.tblResponseDataTable dtResponse)
            : base(dtRequest, dtResponse)
        {
        }

        protected override bool GetTerminalInfo(ref ClientSettings.CRDBParam objCrDBSetup)
        {
            objCrDBSetup = new ClientSettings.CRDBParam();
            return true;
        }
    }
}

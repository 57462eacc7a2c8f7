using System;

namespace BeldeTra
{
    /// <summary>
    /// The resp_code values that the service itself answers with (the numbers of ResponseCodes;
    /// tblRetCode holds their texts).
    /// </summary>
    internal enum RESP_CODE
    {
        NORMAL = ResponseCodes.Success,
        INVALID = ResponseCodes.MessageFormatInvalid,
        SYS_INVALID = ResponseCodes.RequestTypeNotSuport,
        LOC_REG_REQD = ResponseCodes.MissingDataRequest,
        LOY_INVALID = ResponseCodes.MissingDataRequest,
        SYS_ERROR = ResponseCodes.GenericError,
        NA = ResponseCodes.TransactionMissing,
        PREVTRANS_NOACK = ResponseCodes.PreviousTransUnCommit,
        INVALID_TRANSNO = ResponseCodes.InvalidTransNo,
        POST_NOT_APPROVED = ResponseCodes.PostingToIncorrectTrans,
        PROVIDER = ResponseCodes.CreditProviderNotSetup,
        DUP_ERROR = ResponseCodes.ConfilctingTransactionsOnReqTransID,
        SPLIT_TENDER = 40,
        EMV_ERROR = ResponseCodes.ChipMalfunction,
        TRANS_NOTALLOWED = ResponseCodes.TransactionNotAllowed
    }

    /// <summary>Lengths of the reply tags; RESP_MSG is the width a receipt line is built to.</summary>
    internal enum TAG_LIST
    {
        RESP_MSG = 38
    }

    /// <summary>The states of tblResponse.acked (the first ones as GlobalEnums.Acknowledge).</summary>
    internal enum TRANS_STATUS
    {
        UNACKED = 0,
        ACKED = 1,
        VOIDED = 2,
        REVERSED = 3,
        FAILED = 4,
        COMPLETE = 5,
        EMV_CANCEL = 6
    }

    /// <summary>The alignment modes of Tools.FormatString, as PayLTool names them.</summary>
    internal static class FormattedRecpSide
    {
        public const int Left = PayLTool.Tools.StringJustify.LEFT;
        public const int Right = PayLTool.Tools.StringJustify.RIGHT;
        public const int Center = PayLTool.Tools.StringJustify.CENTER;
    }

    /// <summary>The ResponseCode values of a processor reply that the service tells apart.</summary>
    internal static class ResponseCodeParam
    {
        public const int Approved = (int)ResponseCodes.Success;
        public const int ErrorGeneric = (int)ResponseCodes.GenericError;
    }

    /// <summary>How a terminal is attached, with the values of PayLComm's PinPadCommType.</summary>
    internal enum DeviceComType
    {
        Serial = PayLComm.MiscCommProp.PinPadCommType.PP_TYPE_SERIAL,
        Ethernet = PayLComm.MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET
    }

    /// <summary>The errors of the transaction look-ups (ack, status by authorisation code).</summary>
    internal static class WelberioErrors
    {
        internal sealed class Code
        {
            public ResponseCodes EnumValue { get; private set; }
            public Code(ResponseCodes value) { EnumValue = value; }
        }

        internal sealed class Error
        {
            public Code ErrorCode { get; private set; }
            public Error(ResponseCodes value) { ErrorCode = new Code(value); }
        }

        public static readonly Error NoError = new Error(ResponseCodes.Success);
        public static readonly Error invalidReservTrnsID = new Error(ResponseCodes.AckInvalidTrans);
        public static readonly Error transactionNotFound = new Error(ResponseCodes.TransactionMissing);
    }

    /// <summary>The response codes and acknowledgement states of the gift and loyalty processing.</summary>
    internal static class GlobalConstant
    {
        internal enum m_ResponseCode
        {
            Successful = ResponseCodes.Success,
            Failed_Invalid_Amount_Format = ResponseCodes.AmountInvalid,
            Failed_Connect_Cant_Find_Provider = ResponseCodes.ProviderNotSupport,
            Failed_Client_Not_Authorized = ResponseCodes.MissingProviderClientID,
            Failed_Proc_Provider_Not_Responding = ResponseCodes.ProcessTimeOut,
            Transaction_is_in_process = ResponseCodes.AutoReversalFail,
            Failed_Invalid_Transaction_ID = ResponseCodes.AckInvalidTrans,
            Failed_Amount_Not_Match = ResponseCodes.VoidAmtNotEqual,
            Failed_NULL_Processed_Amount = ResponseCodes.OriginalTransWithoutAmt,
            Unfinished_Trans = ResponseCodes.PreviousTransUnCommit,
            Failed_Dupplicate_Transaction = ResponseCodes.CardWithUncommittedTrans,
            Failed_Terminal_Inactive = ResponseCodes.TerminalNotSetUp,
            Invalid_Cardtype = ResponseCodes.CardIsNotValid
        }

        internal enum m_TransAckStatus
        {
            Acked = TRANS_STATUS.ACKED,
            Voided = TRANS_STATUS.VOIDED,
            Complete = TRANS_STATUS.COMPLETE
        }
    }
}

/*
 * Contract exposing a processor's response, its communication object, its remote TCP client and an
 * event for subsystem messages.
 */
using System;

namespace BeldeTra
{
    internal interface IProcessorTrans
    {
        ZenbeVia.ProcessorResponseParam ProcessorResponse { get; set; }

        ProcessorComm ProcessCom { get; set; }

        TCPClientReq RemoteClient { get; set; }

        event EventHandler<SubSystemComEvengArg> SubSystemMsgProcessingEvent;
    }
}

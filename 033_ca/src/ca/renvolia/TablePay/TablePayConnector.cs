/*
 * Sends one TablePay request as UTF-8 XML over a new TCP connection to a service on the local
 * loopback address, and can optionally wait for its reply. Before sending, it switches on two
 * flags in the caller's request. When a reply is awaited, received chunks are collected until the
 * text ends with the response root's closing tag or the peer closes the connection. The collected
 * text is then parsed into a TablePayResponse. Empty or foreign replies map to RESPONSE_FAIL. Any
 * exception maps to RESPONSE_FAIL_NOCOMMUNICATIONWITHSERVICE.
 */
using ca.renvolia.TablePay;
using PayLTool;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace ca.renvolia.TablePay
{
  class TablePayConnector
  {
    #region Properties

    /// <summary>
    /// These are static, so every connector instance targets the same host and port.
    /// </summary>
    internal static IPAddress _tablePayHostIpAddress = IPAddress.Parse("127.0.0.1");
    internal static int _tablePayHostPort = 32000;

    /// <summary>
    /// The timeout is in milliseconds, so 30000 is 30 seconds. It is applied after Connect, so it
    /// bounds only Send and Receive, not the connection attempt.
    /// </summary>
    internal int intPOSTimeout = 30000;

    #endregion

    #region Member Methods

    internal TablePayResponse SendTablePayRequestToService(TablePayRequest request, bool waitForResponse = false) 
    {
      try
      {
        using (TcpClient tcpClient = new System.Net.Sockets.TcpClient())
        {
          tcpClient.Connect(TablePayConnector._tablePayHostIpAddress, TablePayConnector._tablePayHostPort);
          tcpClient.SendTimeout = intPOSTimeout;
          tcpClient.ReceiveTimeout = intPOSTimeout;

          // These flags are set on the caller's own request object before request.Xml is read
          // below, so the object stays changed after the call.
          request.AutoSettleToZero = true;
          request.SendTransactionCompleteNotification = true;

          byte[] data = System.Text.Encoding.UTF8.GetBytes(request.Xml);
          PayLLogger.WriteCommMsg("TablePayRequest sent to Service => " + request.Xml);
          tcpClient.Client.Send(data);

          // Without waiting, success only means the bytes were handed to the socket; the service
          // never confirms receipt.
          if (waitForResponse == false)
          {
            PayLLogger.WriteCommMsg("No response required from service");
            return TablePayResponse.RESPONSE_SUCCESS;
          }


          int bytesRead;
          bool endOfMesage;
          string messageReceived = string.Empty;

          using (MemoryStream ms = new System.IO.MemoryStream())
          {
            do
            {
              // The whole stream is decoded again on every pass. A multi-byte character split
              // across two reads therefore decodes correctly once its second half arrives.
              byte[] dataReceived = new byte[8196];
              bytesRead = tcpClient.Client.Receive(dataReceived);
              ms.Write(dataReceived, 0, bytesRead);

              messageReceived = System.Text.Encoding.UTF8.GetString(ms.ToArray());

              // The loop ends when the text ends with the closing root tag, or when Receive
              // returns 0 because the peer closed. A receive timeout throws and ends up in the
              // catch below.
              endOfMesage = messageReceived.EndsWith(string.Format("</{0}>", TablePayResponse.__XMLROOTNODENAME));
            }
            while (endOfMesage == false && bytesRead > 0);

            if (ms.Length > 0)
            {
              // Only the opening tag's prefix, without the closing '>', is matched, so a root
              // element that carries attributes is still accepted.
              if (messageReceived.Contains(string.Format("<{0}", TablePayResponse.__XMLROOTNODENAME)))
              {
                PayLLogger.WriteCommMsg("TablePayResponse received from Service => " + messageReceived);
                TablePayResponse tablePayResponse = new TablePayResponse(messageReceived);
                return tablePayResponse;
              }
              else
              {
                PayLLogger.WriteCommMsg("Unknown response received from Service => " + messageReceived);
                return TablePayResponse.RESPONSE_FAIL;
              }
            }
            else
            {
              PayLLogger.WriteCommMsg("No response from Service => " + messageReceived);
              return TablePayResponse.RESPONSE_FAIL;
            }
          }
        }
      }
      catch(Exception)
      {
        return TablePayResponse.RESPONSE_FAIL_NOCOMMUNICATIONWITHSERVICE;
      }
    }

    #endregion
  }
}

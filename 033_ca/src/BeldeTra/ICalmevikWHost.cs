/*
 * Declares a WCF web contract with three POST operations. Each takes the raw request body as a
 * Stream, and its UriTemplate maps it to /RequestTransactionXML, /AddUpdateIPAddressXML or the
 * base address.
 */
using System;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace BeldeTra
{
    [ServiceContract]
    public interface ICalmevikWHost
    {
        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "/RequestTransactionXML")]
        void RequestTransactionXML(Stream content);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "/AddUpdateIPAddressXML")]
        void AddUpdateIPAddressXML(Stream content);

        [OperationContract]
        [WebInvoke(Method = "POST", UriTemplate = "")]
        void Post(Stream content);
    }
}

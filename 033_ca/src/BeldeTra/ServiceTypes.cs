/*
 * Small value types shared across the service: start-up parameters, log destinations, licence and
 * transaction flag sets, table-pay settings, and a callback signature taking a client IP string.
 */
using System;

namespace BeldeTra
{
    internal struct InstanceParam
    {
        public bool Initialize;
        public string ClientNo;
    }

    /// <summary>
    /// Values are implicit, so Database is 0, File 1 and AppEvent 2; reordering the members changes
    /// any stored or compared numbers.
    /// </summary>
    internal enum LogType
    {
        Database,
        File,
        AppEvent
    }

    internal struct PLicence
    {
        internal bool DBCR;
        internal bool Gift;
        internal bool Loyalty;
        internal bool Coupon;
    }

    internal struct ServiceTransCommittmentFlags
    {
        public bool Sale;
        public bool Refund;
        public bool Void;
    }

    public delegate void TCPConnectionReset(string ClientIP);

    internal struct TablePayTransSettings
    {
        public string DeviceID;
        public string Cashier;
        public string Invoice;
        public string Table;
    }
}

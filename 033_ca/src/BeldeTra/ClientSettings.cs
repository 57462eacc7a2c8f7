/*
 * Loads one terminal's setup from tblTerminal into a CRDBParam value, found either by location and
 * register codes or by terminal ID, and throws ClientNotAuthorizedException when no row matches.
 * Both lookups fill a typed table through the adapter on the shared DBServer connection and copy
 * the first row's columns, skipping null ones. Reading a terminal also advances its transaction
 * counter in tblTerminalKey. Each lookup picks serial or Ethernet from comm_type, sets SingleTerm
 * from a count of tblRegisterTerminal rows, and disposes the adapter and table on every exit.
 */
using System;
using System.Linq;
using PayLComm;
using ca.renvolia.SynoRex;
using BeldeTra.dtsPAYLinqSettingsTableAdapters;
using BeldeTra.dtsPublicTableAdapters;

namespace BeldeTra
{
  class ClientSettings
  {
    /// <summary>
    /// Thrown by both lookups when the query returns no row for the given register or terminal.
    /// </summary>
    public class ClientNotAuthorizedException : Exception
    {
      public ClientNotAuthorizedException()
      {
      }

      public ClientNotAuthorizedException(string message)
        : base(message)
      {
      }
      public ClientNotAuthorizedException(string message, Exception inner)
          : base(message, inner)
      {
      }
    }

    /// <summary>
    /// Carries one terminal's settings out of the lookups; fields whose columns are null keep their
    /// defaults, which is null for strings and 0 for PortNumber and TransCounter.
    /// </summary>
    internal struct CRDBParam
    {
      public string TerminalID;
      public string PathwayId;
      public MiscCommProp.PinPadCommType DeviceCommType;
      public int PortNumber;
      public bool SingleTerm;
      public string TermIP;
      public string Status;
      public string AuthorizedKey1;
      public string AuthorizedKey2;
      public int TransCounter;
      public string AuthKey;
      public string MerchantTerminalId;
      public string TerminalProtocolType;
      public String UUIDTerminal;
      public string Serial;

    };
    /// <summary>
    /// Reads the rows matching the location and register codes; if several rows match, only the
    /// first in the adapter's order is used.
    /// </summary>
    internal ClientSettings.CRDBParam GetTerminalSettingByLocationRegister(string strLocationCode, string strRegisterCode)
    {
      dtsPAYLinqSettings.tblTerminalDataTable oDT = new dtsPAYLinqSettings.tblTerminalDataTable();
      tblTerminalTableAdapter oTA = new tblTerminalTableAdapter();

      try
      {
        oTA.Connection = DBServer.DBCnn;

        oTA.FillByLocationRegister(oDT, strLocationCode, strRegisterCode);
        if (oDT.Rows.Count > 0)
        {
          ClientSettings.CRDBParam StructTerm = new ClientSettings.CRDBParam();

          StructTerm.TerminalID = oDT[0].terminal_id;
          if (!oDT[0].Ispathway_idNull())
          {
            StructTerm.PathwayId = oDT[0].pathway_id;
          }

          if (!oDT[0].IsserialNumberNull())
          {
              StructTerm.Serial = oDT[0].serialNumber;
          }

          if (!oDT[0].Isport_numberNull())
          {
            StructTerm.PortNumber = oDT[0].port_number;
          }
          StructTerm.Status = oDT[0].term_status;

          StructTerm.AuthorizedKey1 = oDT[0].key_1;
          StructTerm.AuthorizedKey2 = oDT[0].key_2;
          StructTerm.AuthKey = oDT[0].AuthKey;

          if (!oDT[0].IsmerchantTerminalIdNull())
          {
              StructTerm.MerchantTerminalId = oDT[0].merchantTerminalId;
          }
          if (!oDT[0].IsprotocolTypeNull())
          {
              StructTerm.TerminalProtocolType = oDT[0].protocolType;
          }
          // The counter block runs when the row already has a counter, or when a platform with ID
          // Quanedorcrdb or Quanedortable is configured (compared ignoring case); otherwise
          // TransCounter stays 0 and tblTerminalKey is untouched.
          if (!oDT[0].Istrans_counterNull() || ((GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedorcrdb", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0 || (GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedortable", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0))
          {

              if (oDT[0].Istrans_counterNull())
              {
                  // A missing counter gets a new tblTerminalKey row starting at 1 with step 1;
                  // single quotes in the ID are doubled so it stays one SQL string literal, and
                  // the in-memory row is set to 1 to match.
                  DBServer.ExecuteNonQuery("INSERT INTO [tblTerminalKey] ([terminal_id], [trans_counter], [count_inc]) VALUES ('" + StructTerm.TerminalID.Replace("'", "''") + "', 1, 1)");
                  oDT[0].trans_counter = 1;
              }

              // The value handed back is the counter before this call advances it, so each read
              // returns the current number and moves the stored one on.
              StructTerm.TransCounter = oDT[0].trans_counter;
              // With either platform present the counter wraps at 99: a stored 99 is returned and
              // the row is reset to 1, so the next read gets 1. Otherwise it grows by count_inc,
              // so 99 with step 1 becomes 100.
              if (((GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedorcrdb", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0 
                  || (GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedortable", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0) && oDT[0].trans_counter >= 99)
              {
                  DBServer.ExecuteNonQuery("UPDATE [tblTerminalKey] SET [trans_counter] = 1 WHERE [terminal_id]='" + StructTerm.TerminalID.Replace("'", "''") + "'");
              }
              else
              {
                  DBServer.ExecuteNonQuery("UPDATE [tblTerminalKey] SET [trans_counter] = trans_counter + count_inc WHERE terminal_id='" + StructTerm.TerminalID.Replace("'", "''") + "'");
              }


          }
          if (!oDT[0].IsUUIDTerminalNull())
          {
              StructTerm.UUIDTerminal = oDT[0].UUIDTerminal.ToString();
          }
          // comm_type is compared case-sensitively; ETHERNET always selects Ethernet, even when no
          // IP is stored, which leaves TermIP null.
          if (oDT[0].comm_type == "ETHERNET")
          {
            if (!oDT[0].Isethernet_ipNull())
            {
              StructTerm.TermIP = oDT[0].ethernet_ip;
            }

            StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET;
          }
          else if ( oDT[0].comm_type == "DYNAMIC")
          {
            // DYNAMIC chooses Ethernet only when an IP is present and not empty and otherwise
            // falls back to serial; any other comm_type value is serial.
            if (!oDT[0].Isethernet_ipNull() && !String.IsNullOrEmpty(oDT[0].ethernet_ip))
            {
              StructTerm.TermIP = oDT[0].ethernet_ip;
              StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET;
            }
            else
            {
              StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_SERIAL;
            }
          }
          else
          {
            StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_SERIAL;
          }

          // SingleTerm is true only when tblRegisterTerminal holds exactly one row across all
          // registers, not just this one; the cast expects the count to come back as an Int32.
          StructTerm.SingleTerm = ((Int32)DBServer.LookUpValue("SELECT COUNT(*) FROM tblRegisterTerminal") == 1);

          return StructTerm;
        }
        else
        {
          throw new ClientNotAuthorizedException("Register " + strRegisterCode + " is not setup or there is no default terminal attached to it");
        }
      }
      catch
      {
        throw;
      }
      finally
      {
        // Both objects are disposed whether the method returns or throws.
        if (oDT != null)
        {
          oDT.Dispose();
        }

        if (oTA != null)
        {
          oTA.Dispose();
        }
      }
    }

    /// <summary>
    /// Calls the ID lookup with an empty ID, which reads the unfiltered table and uses its first
    /// row.
    /// </summary>
    internal ClientSettings.CRDBParam GetTerminalSettingByID()
    {
      return GetTerminalSettingByID(string.Empty);
    }

    /// <summary>
    /// Uses the same mapping and counter handling as the register lookup but selects by terminal
    /// ID; a null, empty or whitespace ID fills all terminals and takes the first row.
    /// </summary>
    internal ClientSettings.CRDBParam GetTerminalSettingByID(string strTerminalID)
    {
      dtsPAYLinqSettings.tblTerminalDataTable oDT = new dtsPAYLinqSettings.tblTerminalDataTable();
      tblTerminalTableAdapter oTA = new tblTerminalTableAdapter();

      try
      {
        oTA.Connection = DBServer.DBCnn;

        if (!String.IsNullOrWhiteSpace(strTerminalID))
        {
          oTA.FillByTerminal(oDT, strTerminalID);
        }
        else
        {
          oTA.Fill(oDT);
        }

        if (oDT.Rows.Count > 0)
        {
          ClientSettings.CRDBParam StructTerm = new ClientSettings.CRDBParam();

          StructTerm.TerminalID = oDT[0].terminal_id;
          if (!oDT[0].Ispathway_idNull())
          {
            StructTerm.PathwayId = oDT[0].pathway_id;
          }

          if (!oDT[0].IsserialNumberNull())
          {
              StructTerm.Serial = oDT[0].serialNumber;
          }

          if (!oDT[0].Isport_numberNull())
          {
            StructTerm.PortNumber = oDT[0].port_number;
          }
          StructTerm.Status = oDT[0].term_status;

          StructTerm.AuthorizedKey1 = oDT[0].key_1;
          StructTerm.AuthorizedKey2 = oDT[0].key_2;
          StructTerm.AuthKey = oDT[0].AuthKey;

          if (!oDT[0].IsmerchantTerminalIdNull())
          {
            StructTerm.MerchantTerminalId = oDT[0].merchantTerminalId;
          }

          if (!oDT[0].IsprotocolTypeNull())
          {
            StructTerm.TerminalProtocolType = oDT[0].protocolType;
          }

          // Same counter rule as the register lookup: the returned TransCounter is the value
          // before the increment, and it wraps at 99 only when Quanedorcrdb or Quanedortable is
          // configured.
          if (!oDT[0].Istrans_counterNull() || ((GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedorcrdb", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0 || (GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedortable", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0))
          {

              if (oDT[0].Istrans_counterNull())
              {
                  DBServer.ExecuteNonQuery("INSERT INTO [tblTerminalKey] ([terminal_id], [trans_counter], [count_inc]) VALUES ('" + StructTerm.TerminalID.Replace("'", "''") + "', 1, 1)");
                  oDT[0].trans_counter = 1;
              }

              StructTerm.TransCounter = oDT[0].trans_counter;
              if (((GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedorcrdb", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0
                  || (GlobalParams.Platforms.Where(x => x.Value.ID.Equals("Quanedortable", StringComparison.InvariantCultureIgnoreCase)).ToList()).Count > 0) && oDT[0].trans_counter >= 99)
              {
                  DBServer.ExecuteNonQuery("UPDATE [tblTerminalKey] SET [trans_counter] = 1 WHERE [terminal_id]='" + StructTerm.TerminalID.Replace("'", "''") + "'");
              }
              else
              {
                  DBServer.ExecuteNonQuery("UPDATE [tblTerminalKey] SET [trans_counter] = trans_counter + count_inc WHERE terminal_id='" + StructTerm.TerminalID.Replace("'", "''") + "'");
              }


          }

          // As in the register lookup: DYNAMIC picks Ethernet only when an IP is set.
          if (oDT[0].comm_type == "ETHERNET")
          {
            if (!oDT[0].Isethernet_ipNull())
            {
              StructTerm.TermIP = oDT[0].ethernet_ip;
            }

            StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET;
          }
          else if (oDT[0].comm_type == "DYNAMIC" && !oDT[0].Isethernet_ipNull() && !String.IsNullOrEmpty(oDT[0].ethernet_ip))
          {
            StructTerm.TermIP = oDT[0].ethernet_ip;
            StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_ETHERNET;
          }
          else
          {
            StructTerm.DeviceCommType = MiscCommProp.PinPadCommType.PP_TYPE_SERIAL;
          }

          StructTerm.SingleTerm = ((Int32)DBServer.LookUpValue("SELECT COUNT(*) FROM tblRegisterTerminal") == 1);

          return StructTerm;
        }
        else
        {
          // With an empty ID this happens only when the table has no rows at all, and the message
          // then shows no terminal ID.
          throw new ClientNotAuthorizedException("Terminal " + strTerminalID + " is not setup");
        }
      }
      catch
      {
        throw;
      }
      finally
      {
        if (oDT != null)
        {
          oDT.Dispose();
        }

        if (oTA != null)
        {
          oTA.Dispose();
        }
      }
    }
  }
}

/*
 * Serializable record of a client location held in public fields. A new instance is active and not
 * seasonal, and both seasonal dates stay null until set.
 */
using System;
using System.ComponentModel;

namespace ca.renvolia.SynoRex
{
    /// <summary>
    /// Type to store basic information about a client location
    /// </summary>
    [Serializable]
    public class RenvoliaClientLocationStruct
    {
        public String ClientId = String.Empty;
        public String Description = String.Empty;
        public Boolean IsActive = true;
        public Boolean IsSeasonalLocation = false;
        public String LocationId = String.Empty;
        public DateTime? SeasonalEffectiveDate = null;
        public DateTime? SeasonalExpirationDate = null;

        public RenvoliaClientLocationStruct()
        {

        }
    }
}

/*
 * Models a software version with release and build numbers on top of a base major/minor version.
 * It orders and compares versions field by field, builds dotted display strings, and parses dotted
 * text. It also keeps a baseline of the release number, build number and release type. The first
 * setter assignment records that baseline, and setting IsNew to false moves it to the current
 * values through CommitChanges.
 */
using System;
using System.Xml.Serialization;
using Newtonsoft.Json;
using ca.renvolia.EvriBex;

namespace ca.renvolia.SynoRex
{
    [Serializable]
    public class RenvoliaSoftwareVersionRelease : RenvoliaSoftwareVersion
    {
        #region Statics
        public static bool operator >(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            if ((object)source == null || (object)compare == null) return false;
            if (source.MajorVersion > compare.MajorVersion) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion > compare.MinorVersion) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion == compare.MinorVersion && source.ReleaseNumber > compare.ReleaseNumber) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion == compare.MinorVersion && source.ReleaseNumber == compare.ReleaseNumber && source.BuildNumber > compare.BuildNumber) return true;
            return false;
        }

        /// <summary>
        /// A null on either side gives false, even when both sides are null.
        /// </summary>
        public static bool operator >=(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            if ((object)source == null || (object)compare == null) return false;
            return source > compare || source == compare;
        }

        /// <summary>
        /// This mirrors operator &gt;, with the same field order and the same false result for a
        /// null operand.
        /// </summary>
        public static bool operator <(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            if ((object)source == null || (object)compare == null) return false;
            if (source.MajorVersion < compare.MajorVersion) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion < compare.MinorVersion) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion == compare.MinorVersion && source.ReleaseNumber < compare.ReleaseNumber) return true;
            if (source.MajorVersion == compare.MajorVersion && source.MinorVersion == compare.MinorVersion && source.ReleaseNumber == compare.ReleaseNumber && source.BuildNumber < compare.BuildNumber) return true;
            return false;
        }

        public static bool operator <=(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            if ((object)source == null || (object)compare == null) return false;
            return source < compare || source == compare;
        }

        /// <summary>
        /// The casts to object keep these null checks from calling this operator again. If Equals
        /// reports true, the result is true and the four numeric fields are not compared.
        /// </summary>
        public static bool operator ==(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            if ((object)source == (object)compare) return true;
            if ((object)source == null || (object)compare == null) return false;
            if (source.Equals(compare)) return true;
            if (source.MajorVersion != compare.MajorVersion) return false;
            if (source.MinorVersion != compare.MinorVersion) return false;
            if (source.ReleaseNumber != compare.ReleaseNumber) return false;
            if (source.BuildNumber != compare.BuildNumber) return false;
            return true;
        }

        public static bool operator !=(RenvoliaSoftwareVersionRelease source, RenvoliaSoftwareVersionRelease compare)
        {
            return !(source == compare);
        }
        #endregion
        #region Enums
        /// <summary>
        /// The numeric values are 0, 1, 5 and 8, with gaps between them. Undefined is what Validate
        /// rejects, and it also marks a release-type baseline that has not been set yet.
        /// </summary>
        public enum ReleaseTypes { Undefined = 0, Alpha = 1, Beta = 5, Release = 8 }
        #endregion
        #region Variables
        private int _buildNumber;
        public int BuildNumber
        {
            get { return this._buildNumber; }
            // The baseline starts at -1, so the first non-negative assignment is recorded and
            // later ones leave it alone. For example, setting 12 and then 13 leaves
            // PreviousBuildNumber at 12.
            set
            {
                this._buildNumber = value;
                if (_previousBuildNumber < 0) _previousBuildNumber = value;
            }
        }
        public bool IsNew
        {
            get
            {
                return _isNew;
            }
            // Only setting false commits the current values as the new baseline. Setting true
            // changes the flag and leaves the baseline as it is.
            set
            {
                _isNew = value;
                if (!_isNew) CommitChanges();
            }
        }
        private int _previousBuildNumber = -1;

        public int PreviousBuildNumber
        {
            get { return _previousBuildNumber; }
        }
        public string ReleaseId
        {
            // Gives "Release.Build", for example "3.7". The string overload of
            // GetBuildIndicatorString accepts this form.
            get { return string.Format("{0}.{1}", ReleaseNumber.ToString(), BuildNumber.ToString()); }
        }
        private int _previousReleaseNumber = -1;
        private int _releaseNumber;
        public int ReleaseNumber
        {
            get { return this._releaseNumber; }
            set
            {
                this._releaseNumber = value;
                if (_previousReleaseNumber < 0) _previousReleaseNumber = value;
            }
        }
        private ReleaseTypes _previousReleaseType;
        private ReleaseTypes _releaseType;
        public ReleaseTypes ReleaseType
        {
            get { return this._releaseType; }
            // While the baseline is still Undefined, every assignment overwrites it. Once a
            // defined type is stored there, later assignments no longer change it.
            set
            {
                this._releaseType = value;
                if (_previousReleaseType.Equals(ReleaseTypes.Undefined)) _previousReleaseType = value;
            }
        }
        public string VersionReleaseBuildId
        {
            get { return this.ToString(false); }
        }
        #endregion
        #region Constructor
        public RenvoliaSoftwareVersionRelease()
        {
        }
        public RenvoliaSoftwareVersionRelease(bool isNew)
            : this()
        {
            // This writes the field directly, so CommitChanges does not run as it would through
            // the IsNew setter.
            _isNew = isNew;
        }
        public RenvoliaSoftwareVersionRelease(string versionNumber)
            : this()
        {
            this.VersionNumber = versionNumber;
            // Release and build are taken only when the text has exactly four dot-separated parts.
            // Conversion errors are swallowed, including the one from a null string. If part 2
            // converts and part 3 fails, ReleaseNumber has already been set.
            try
            {
                string[] parts = versionNumber.Split('.');
                if(parts.Length == 4)
                {
                    this.ReleaseNumber = Convert.ToInt32(parts[2]);
                    this.BuildNumber = Convert.ToInt32(parts[3]);
                }
            }
            catch
            {
            }
        }
        public RenvoliaSoftwareVersionRelease(string versionNumber, bool isNew)
            : this(versionNumber)
        {
            // This sets the flag after the string constructor has run, and it skips CommitChanges.
            _isNew = isNew;
        }
        #endregion
        #region Public
        #region Statics
        public static string GetBuildIndicatorString(string version, string release, ReleaseTypes releaseType)
        {
            return GetBuildIndicatorString(version, release, releaseType, true);
        }
        public static string GetBuildIndicatorString(string version, string release, ReleaseTypes releaseType, bool showReleaseType)
        {
            // The release text needs at least two numeric parts, such as "3.7". With fewer parts,
            // or with non-numeric text, Convert and the array index throw.
            string[] parts = release.Split('.');
            return GetBuildIndicatorString(version, Convert.ToInt32(parts[0]), Convert.ToInt32(parts[1]), releaseType, showReleaseType);
        }
        public static string GetBuildIndicatorString(string version, int release, int build, ReleaseTypes releaseType)
        {
            return GetBuildIndicatorString(version, release, build, releaseType, true);
        }
        public static string GetBuildIndicatorString(string version, int release, int build, ReleaseTypes releaseType, bool showReleaseType)
        {
            return string.Format("{0}.{1}.{2}{3}",
                version, release.ToString(), build.ToString(),
                (showReleaseType && releaseType != ReleaseTypes.Release && releaseType != ReleaseTypes.Undefined) ? " (" + releaseType.ToString() + ")" : ""
                );
        }
        public static string GetBuildIndicatorString(int majorVersion, int minorVersion, int release, int build, ReleaseTypes releaseType, bool showReleaseType)
        {
            return string.Format("{0}.{1}.{2}.{3}{4}",
                majorVersion.ToString(), minorVersion.ToString(), release.ToString(), build.ToString(),
                (showReleaseType && releaseType != ReleaseTypes.Release && releaseType != ReleaseTypes.Undefined) ? " (" + releaseType.ToString() + ")" : ""
                );
        }
        #endregion
        public void Parse(string versionString)
        {
            if (string.IsNullOrWhiteSpace(versionString)) return;
            // Empty entries are removed, so "2..1" parses as major 2, minor 1. The fields are
            // written directly, so the baselines are not touched and VersionNumber is not changed.
            // Parsing stops at the first part that is missing or invalid. A failed TryParse sets
            // its field to 0, so "2.x" leaves major 2 and minor 0, and the later fields keep their
            // old values.
            string[] parts = versionString.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length < 1 || !int.TryParse(parts[0], out this._majorVersion)) return;
            if (parts.Length < 2 || !int.TryParse(parts[1], out this._minorVersion)) return;
            if (parts.Length < 3 || !int.TryParse(parts[2], out this._releaseNumber)) return;
            if (parts.Length >= 4)
            {
                int.TryParse(parts[3], out this._buildNumber);
            }
        }
        public override string ToString()
        {
            return ToString(false);
        }
        /// <summary>
        /// Passing false gives the four dotted numbers with no release-type suffix.
        /// </summary>
        public string ToString(bool includeReleaseType)
        {
            return RenvoliaSoftwareVersionRelease.GetBuildIndicatorString(this.MajorVersion, this.MinorVersion, this.ReleaseNumber, this.BuildNumber, this.ReleaseType, includeReleaseType);
        }
        public ValidationResult Validate()
        {
            // Every check runs, so one result can hold several errors. ReleaseNumber and
            // BuildNumber fail only when they are negative, so zero passes.
            ValidationResult result = new ValidationResult();
            if (string.IsNullOrWhiteSpace(VersionNumber)) result.AddError("Version Number is required");
            if (ReleaseNumber < 0) result.AddError("Release Number is required");
            if (BuildNumber < 0) result.AddError("Build Number is required");
            if (ReleaseType == ReleaseTypes.Undefined) result.AddError("Release Type is required");
            return result;
        }
        #endregion
        #region Private
        /// <summary>
        /// The current values become the baseline. After this, the setters' "first assignment"
        /// checks no longer apply until a baseline returns to -1 or Undefined.
        /// </summary>
        private void CommitChanges()
        {
            _previousReleaseNumber = _releaseNumber;
            _previousBuildNumber = _buildNumber;
            _previousReleaseType = _releaseType;
        }
        #endregion
    }
}

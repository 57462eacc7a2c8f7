using ca.renvolia.EvriBex;
using ca.renvolia.EvriBex.extensions;
using System;

namespace ca.renvolia.SynoRex {
    /// <summary>
    /// Holds a major.minor version, a release date and the values last committed as "previous";
    /// ordering and equality use only major and minor.
    /// </summary>
    [Serializable]
    public class RenvoliaSoftwareVersion {
        #region Storage Variables

        protected bool _isNew = false;
        protected DateTime _previousReleaseDate = DateTime.MinValue;
        /// <summary>
        /// -1 and DateTime.MinValue mark a previous value as unset; the first assignment to the
        /// matching property fills it in.
        /// </summary>
        protected int _previousMajorVersion = -1;
        protected int _previousMinorVersion = -1;
        protected DateTime _releaseDate = DateTime.MinValue;
        protected int _majorVersion = 0;
        protected int _minorVersion = 0;

        #endregion

        #region Constructors / Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RenvoliaSoftwareVersion"/> class.
        /// </summary>
        public RenvoliaSoftwareVersion() {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="RenvoliaSoftwareVersion"/> class.
        /// </summary>
        /// <param name="isNew">if set to <c>true</c> [is new].</param>
        public RenvoliaSoftwareVersion(bool isNew)
            : this() {
            // Assigns the field directly, so passing false does not commit the current values the
            // way setting IsNew to false does.
            _isNew = isNew;
        }
        #endregion

        #region Operator Logic
        /// <summary>
        /// Implements the operator &gt;.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator >(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            // The object casts keep these checks from calling the overloaded == recursively; a
            // null on either side makes both > and < return false.
            if((object)source == null || (object)compare == null) {
                return false;
            }

            return source.MajorVersion > compare.MajorVersion || (source.MajorVersion == compare.MajorVersion && source.MinorVersion > compare.MinorVersion);
        }
        /// <summary>
        /// Implements the operator &gt;=.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator >=(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            // A null on either side gives false here, even though == treats two nulls as equal.
            if((object)source == null || (object)compare == null) {
                return false;
            }

            return source > compare || source == compare;
        }
        /// <summary>
        /// Implements the operator &lt;.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator <(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            if((object)source == null || (object)compare == null) {
                return false;
            }

            return source.MajorVersion < compare.MajorVersion || (source.MajorVersion == compare.MajorVersion && source.MinorVersion < compare.MinorVersion);
        }
        /// <summary>
        /// Implements the operator &lt;=.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator <=(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            if((object)source == null || (object)compare == null) {
                return false;
            }

            return source < compare || source == compare;
        }
        /// <summary>
        /// Implements the operator ==.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator ==(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            // Checked first so two nulls, or the same instance, compare equal without reaching the
            // null test below.
            if(Object.ReferenceEquals(source, compare)) {
                return true;
            }

            if((object)source == null || (object)compare == null) {
                return false;
            }

            // Release date and previous values play no part; 2.3 equals 2.3 whatever their dates.
            return source.Equals(compare) || (source.MajorVersion == compare.MajorVersion && source.MinorVersion == compare.MinorVersion);
        }
        /// <summary>
        /// Implements the operator !=.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="compare">The compare.</param>
        /// <returns>
        /// The result of the operator.
        /// </returns>
        public static bool operator !=(RenvoliaSoftwareVersion source, RenvoliaSoftwareVersion compare) {
            return !(source == compare);
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets a value indicating whether this instance is new.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is new; otherwise, <c>false</c>.
        /// </value>
        public bool IsNew {
            get {
                return _isNew;
            }
            set {
                _isNew = value;
                // Only setting false commits, and it commits again each time; setting true leaves
                // the previous values as they are.
                if(_isNew == false) {
                    CommitChanges();
                }
            }
        }
        /// <summary>
        /// Gets or sets the major version.
        /// </summary>
        /// <value>
        /// The major version.
        /// </value>
        public int MajorVersion {
            get {
                return _majorVersion;
            }
            set {
                _majorVersion = value;
                // Until a commit, the previous value stays the first value ever assigned: setting
                // 3 then 4 leaves PreviousMajorVersion at 3.
                if(_previousMajorVersion == -1) {
                    _previousMajorVersion = value;
                }
            }
        }
        /// <summary>
        /// Gets or sets the minor version.
        /// </summary>
        /// <value>
        /// The minor version.
        /// </value>
        public int MinorVersion {
            get {
                return _minorVersion;
            }
            set {
                _minorVersion = value;
                if(_previousMinorVersion == -1) {
                    _previousMinorVersion = value;
                }
            }
        }
        /// <summary>
        /// Gets the previous release date.
        /// </summary>
        /// <value>
        /// The previous release date.
        /// </value>
        public DateTime PreviousReleaseDate {
            get {
                return _previousReleaseDate;
            }
        }

        /// <summary>
        /// Gets the previous major version.
        /// </summary>
        /// <value>
        /// The previous major version.
        /// </value>
        public int PreviousMajorVersion {
            get {
                return _previousMajorVersion;
            }
        }
        /// <summary>
        /// Gets the previous minor version.
        /// </summary>
        /// <value>
        /// The previous minor version.
        /// </value>
        public int PreviousMinorVersion {
            get {
                return _previousMinorVersion;
            }
        }
        /// <summary>
        /// Gets the previous version number.
        /// </summary>
        /// <value>
        /// The previous version number.
        /// </value>
        public string PreviousVersionNumber {
            get {
                return GetPreviousVersionNumber();
            }
        }
        /// <summary>
        /// Gets or sets the release date.
        /// </summary>
        /// <value>
        /// The release date.
        /// </value>
        public DateTime ReleaseDate {
            get {
                return _releaseDate;
            }
            set {
                // The time of day is dropped from the current release date.
                _releaseDate = value.Date;
                if(_previousReleaseDate == DateTime.MinValue) {
                    _previousReleaseDate = value;
                }
            }
        }
        /// <summary>
        /// Gets or sets the version number.
        /// </summary>
        /// <value>
        /// The version number.
        /// </value>
        public string VersionNumber {
            get {
                return GetVersionNumber();
            }
            set {
                SetVersionNumber(value);
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Validates this instance.
        /// </summary>
        public ValidationResult Validate() {
            var results = new ValidationResult();
            if(this.ReleaseDate.Equals(DateTime.MinValue)) {
                results.AddError("Release Date is requred");
            }
            // DateTime.Now keeps its time of day while the release date is at midnight, so a date
            // exactly three months back warns and one exactly three months ahead does not. An
            // unset date also triggers this warning along with the error above.
            if(this.ReleaseDate.Date <= DateTime.Now.AddMonths(-3) || this.ReleaseDate.Date > DateTime.Now.AddMonths(3)) {
                results.AddWarning("Release date is more tha 3 months prior, or after, today's date");
            }
            // Either part alone may be zero, so 0.1 and 4.0 pass while 0.0 and any negative part
            // fail.
            if((this.MajorVersion < 0 || this.MinorVersion < 0) || (this.MajorVersion == 0 && this.MinorVersion == 0)) {
                results.AddError("Major and Minor Version are required, and must be collectively greater than zero (e.g., 0.1, 4.18)");
            }
            return results;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Commits the changes to the previous versions.
        /// </summary>
        private void CommitChanges() {
            // Copies current into previous, so afterwards the previous release date is date-only
            // like the current one.
            _previousReleaseDate = _releaseDate;
            _previousMajorVersion = _majorVersion;
            _previousMinorVersion = _minorVersion;
        }
        /// <summary>
        /// Gets the previous version number.
        /// </summary>
        private string GetPreviousVersionNumber() {
            // Before any version is assigned, this yields "-1.-1".
            return string.Format("{0}.{1}", this.PreviousMajorVersion, this.PreviousMinorVersion);
        }
        /// <summary>
        /// Gets the version number.
        /// </summary>
        private string GetVersionNumber() {
            return string.Format("{0}.{1}", this.MajorVersion, this.MinorVersion);
        }
        /// <summary>
        /// Sets the version number.
        /// </summary>
        /// <param name="versionNumber">The version number.</param>
        protected void SetVersionNumber(string versionNumber) {
            // Null or blank input leaves both parts unchanged.
            if(string.IsNullOrWhiteSpace(versionNumber)) {
                return;
            }
            // Empty pieces are dropped before the positions are read, so "1..2" gives 1.2 and ".5"
            // sets the major to 5. Pieces past the second are ignored, so "1.2.3" gives 1.2. A
            // single piece such as "3" sets only the major and keeps the current minor.
            var split = versionNumber.Split(new string[] { ".", }, StringSplitOptions.RemoveEmptyEntries);
            // If a conversion throws, the exception is swallowed and any part already assigned
            // stays set.
            try {
                if(split.Length >= 1 && split[0].IsNumeric()) {
                    this.MajorVersion = Convert.ToInt32(split[0]);
                }
                if(split.Length >= 2 && split[1].IsNumeric()) {
                    this.MinorVersion = Convert.ToInt32(split[1]);
                }
            }
            catch (Exception) {
            }
        }
        #endregion
    }
}

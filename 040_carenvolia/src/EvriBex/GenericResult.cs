/*
 * Collects error messages, warning messages and exceptions for an operation, along with an
 * optional return object and a tree of nested results. The merged lists, the Has* checks and
 * IsValid all recurse into InnerResults, so a parent reports problems added to any descendant.
 * ErrorCount and WarningCount read only this instance's own lists. Summary text is built on demand
 * from the merged lists, either in long form with one item per line or in short form separated by
 * commas, and the HTML variants turn its line breaks into br tags.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.EvriBex
{
    [Serializable]
    public class GenericResult
    {
        #region public properties
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                // The value is trimmed on assignment, so a non-null value is required.
                _description = value.Trim();
            }
        }

        public Int32 ErrorCount
        {
            get
            {
                // Counts only this instance's own errors; errors held in InnerResults show up in
                // Errors and HasErrors but not in this count.
                return _errors.Count;
            }
        }

        public List<String> Errors
        {
            get
            {
                // Union merges the own list with every nested result's Errors, recursively, and
                // drops duplicates: own errors A and inner errors A, B give A, B. A new list is
                // built on each call, so adding to it does not change the result.
                return _errors.Union(_innerResults.SelectMany(x => x.Errors)).ToList();
            }
        }

        public String ErrorSummary
        {
            get
            {
                return GetErrorSummary();
            }
        }

        public string ErrorSummaryAsHtml
        {
            get
            {
                return GetErrorSummary().Replace(Environment.NewLine, @"<br />");
            }
        }

        public List<Exception> Exceptions
        {
            get
            {
                // Exception uses reference equality, so Union collapses an entry only when the
                // same exception object appears twice.
                return _exceptions.Union(_innerResults.SelectMany(x => x.Exceptions)).ToList();
            }
        }

        public Boolean HasErrors
        {
            get
            {
                // True when this result or any nested result, at any depth, holds an error;
                // exceptions and warnings alone do not count.
                return !(_errors.Count == 0 && _innerResults.Where(x => x.HasErrors).ToList().Count == 0);
            }
        }

        public Boolean HasExceptions
        {
            get
            {
                return !(_exceptions.Count == 0 && _innerResults.Where(x => x.HasExceptions).ToList().Count == 0);
            }
        }

        public Boolean HasWarnings
        {
            get
            {
                return !(_warnings.Count == 0 && _innerResults.Where(x => x.HasWarnings).ToList().Count == 0);
            }
        }

        public List<GenericResult> InnerResults
        {
            // Returns the live list, so nested results are attached by adding to it; no method
            // shown here adds to it.
            get { return _innerResults; }
        }

        public Boolean IsValid
        {
            get
            {
                // Valid means no errors and no exceptions here or in any nested result; warnings
                // never affect validity.
                return !(_errors.Count != 0 || _exceptions.Count != 0 || _innerResults.Where(x => !x.IsValid).ToList().Count != 0);
            }
        }

        public Object ReturnObject
        {
            get { return _returnObject; }
            set { _returnObject = value; }
        }

        public String Summary
        {
            get
            {
                return GetSummary();
            }
        }

        public string SummaryAsHtml
        {
            get
            {
                return GetSummary().Replace(Environment.NewLine, @"<br />");
            }
        }

        public String SummaryShort
        {
            get
            {
                return GetSummary(true);
            }
        }

        public Int32 WarningCount
        {
            get
            {
                return _warnings.Count;
            }
        }

        public List<String> Warnings
        {
            get
            {
                return _warnings.Union(_innerResults.SelectMany(x => x.Warnings)).ToList();
            }
        }

        public String WarningSummary
        {
            get
            {
                return GetWarningSummary();
            }
        }

        public string WarningSummaryAsHtml
        {
            get
            {
                return GetWarningSummary().Replace(Environment.NewLine, @"<br />");
            }
        }

        #endregion

        #region constructors
        public GenericResult()
        {
        }

        /// <summary>
        /// Copies the own error, exception and warning lists of each GenericResult item, keeping
        /// duplicates and skipping other objects; the items' InnerResults are not carried over.
        /// </summary>
        public GenericResult(IList results) : this()
        {
            foreach (object result in results)
            {
                if (result is GenericResult)
                {
                    _errors.AddRange(((GenericResult)result)._errors);
                    _exceptions.AddRange(((GenericResult)result)._exceptions);
                    _warnings.AddRange(((GenericResult)result)._warnings);
                }
            }                
        }

        ~GenericResult()
        {
            _returnObject = null;

            if (_errors != null)
            {
                _errors.Clear();
                _errors = null;
            }
            if (_exceptions != null)
            {
                _exceptions.Clear();
                _exceptions = null;
            }
            if (_warnings != null)
            {
                _warnings.Clear();
                _warnings = null;
            }
        }
        #endregion

        #region public operators
        public static implicit operator Boolean(GenericResult result)
        {
            return result.IsValid;
        }

        /// <summary>
        /// Applies only with the bool on the left, as in true == result, and compares it with
        /// IsValid.
        /// </summary>
        public static bool operator ==(Boolean @bool, GenericResult result)
        {
            return result.IsValid.Equals(@bool);
        }

        public static bool operator !=(Boolean @bool, GenericResult result)
        {
            return result.IsValid.Equals(@bool) == false;
        }
        #endregion

        #region public methods
        public void AddError(String errorMessage)
        {
            _errors.Add(errorMessage);
        }

        public void AddException(Exception ex)
        {
            _exceptions.Add(ex);
        }

        public void AddWarning(String warningMessage)
        {
            _warnings.Add(warningMessage);
        }
        #endregion

        #region protected members
        protected Object _returnObject;
        protected String _description = String.Empty;
        protected List<String> _errors = new List<String>();
        protected List<Exception> _exceptions = new List<Exception>();
        protected List<GenericResult> _innerResults = new List<GenericResult>();
        protected List<String> _warnings = new List<String>();

        protected String GetErrorSummary()
        {
            return GetErrorSummary(false);
        }

        protected String GetErrorSummary(bool useShortSummary)
        {
            // For errors a and b, the long form gives ERRORS: followed by "- a" and "- b" on
            // separate lines. The short form gives "ERRORS: a, b," because Trim leaves the last
            // comma for GetSummary to strip.
            String summary = "ERRORS:" + (!useShortSummary ? "\r\n" : " ");
            foreach (String error in Errors)
            {
                summary += ((!useShortSummary) ? "- " : String.Empty) + error + ((!useShortSummary) ? "\r\n" : ", ");
            }
            return summary.Trim();
        }

        protected String GetSummary()
        {
            return GetSummary(false);
        }

        /// <summary>
        /// Exceptions are never listed. When there are no errors and no warnings, the fixed text is
        /// returned without the description. In short form with errors a, b, warning w and no
        /// description, the result is "ERRORS: a, b, WARNINGS: w".
        /// </summary>
        protected String GetSummary(bool useShortSummary)
        {
            String summary = String.Empty;

            if (!String.IsNullOrWhiteSpace(Description))
            {
                summary += String.Format("{0}\r\n", Description.ToUpper());
            }

            if (!HasErrors && !HasWarnings)
            {
                return "No Errors or Warnings";
            }

            if (HasErrors)
            {
                summary += (!useShortSummary ? "\r\n" : " ") + GetErrorSummary(useShortSummary);
            }

            if (HasWarnings)
            {
                summary += (!useShortSummary ? "\r\n" : " ") + GetWarningSummary(useShortSummary);
            }

            // The first Trim removes outer line breaks and spaces; the second strips the trailing
            // comma that the short form leaves behind.
            return summary.Trim().Trim(new[] { ' ', ',' });
        }

        protected String GetWarningSummary()
        {
            return GetWarningSummary(false);
        }

        protected String GetWarningSummary(bool useShortSummary)
        {
            String summary = "WARNINGS:" + (!useShortSummary ? "\r\n" : " ");
            foreach (String warning in Warnings)
            {
                summary += ((!useShortSummary) ? "- " : String.Empty) + warning + ((!useShortSummary) ? "\r\n" : ", ");
            }
            return summary.Trim();
        }
        #endregion
    }
}

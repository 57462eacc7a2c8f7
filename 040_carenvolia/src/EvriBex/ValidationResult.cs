/*
 * Specializes GenericResult for validation outcomes. Its list constructor merges the own errors,
 * exceptions and warnings of ValidationResult items only, skips plain GenericResult items and
 * other objects, and carries over no InnerResults.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ca.renvolia.EvriBex
{
    [Serializable]
    public class ValidationResult : GenericResult
    {
        public ValidationResult()
        {
        }

        public ValidationResult(IList validationResults) : this()
        {
            foreach (object validationResult in validationResults)
            {
                if (validationResult is ValidationResult)
                {
                    _errors.AddRange(((ValidationResult)validationResult)._errors);
                    _exceptions.AddRange(((ValidationResult)validationResult)._exceptions);
                    _warnings.AddRange(((ValidationResult)validationResult)._warnings);
                }
            }
        }

        ~ValidationResult()
        {

        }
    }
}

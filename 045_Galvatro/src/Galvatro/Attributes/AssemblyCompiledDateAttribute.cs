/*
 * Assembly-level attribute that holds an optional compile date: null by default, or a DateTime
 * built from year, month and day, which throws for an impossible date.
 */
using System;

namespace Galvatro.Attributes
{
    [AttributeUsageAttribute(AttributeTargets.Assembly)] 
    public class AssemblyCompiledDateAttribute : Attribute
    {
        public DateTime? CompiledDate { get; set; }

        public AssemblyCompiledDateAttribute()
        {
            CompiledDate = null;
        }

        public AssemblyCompiledDateAttribute(int inYear, int inMonth, int inDay)
        {
            CompiledDate = new DateTime(inYear, inMonth, inDay);
        }
    }
}

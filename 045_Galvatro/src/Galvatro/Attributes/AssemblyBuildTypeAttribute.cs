/*
 * Assembly-level attribute that holds an optional BuildType: null from the parameterless
 * constructor, or the value passed to the other constructor.
 */
using System;

namespace Galvatro.Attributes
{
    [AttributeUsageAttribute(AttributeTargets.Assembly)]
    public class AssemblyBuildTypeAttribute : Attribute
    {
        public BuildType? BuildType { get; set; }

        public AssemblyBuildTypeAttribute()
        {
            BuildType = null;
        }

        public AssemblyBuildTypeAttribute(BuildType inReleaseType)
        {
            BuildType = inReleaseType;
        }
    }
}

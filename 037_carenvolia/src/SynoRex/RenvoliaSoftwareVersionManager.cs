/*
 * Keeps software release entries in a list, ordered newest first when built from a collection, and
 * hands out filtered copies by minimum release type and optional version bounds. The bound checks
 * use the comparison operators of RenvoliaSoftwareVersionRelease, so they follow whatever ordering
 * that type defines.
 */
using System.Collections.Generic;
using System.Linq;

namespace ca.renvolia.SynoRex
{
    public class RenvoliaSoftwareVersionManager : List<RenvoliaSoftwareVersionRelease>
    {
        public RenvoliaSoftwareVersionManager()
        { 
        
        }

        /// <summary>
        /// Sorts by MajorVersion, then MinorVersion, then ReleaseNumber, all descending, before
        /// adding, so 2.1.0 comes before 2.0.5 and 1.9.9; items added later through List methods
        /// are not re-sorted.
        /// </summary>
        public RenvoliaSoftwareVersionManager(IList<RenvoliaSoftwareVersionRelease> versionReleases)
            : this()
        {
            foreach (object release in versionReleases.OrderByDescending(x => x.MajorVersion).ThenByDescending(x => x.MinorVersion).ThenByDescending(x => x.ReleaseNumber))
            {
                if (release is RenvoliaSoftwareVersionRelease)
                {
                    this.Add((RenvoliaSoftwareVersionRelease)release);   
                }
            }
        }

        ~RenvoliaSoftwareVersionManager()
        {
            this.Clear();
        }

        /// <summary>
        /// Get all list of released versions
        /// </summary>
        /// <returns></returns>
        public List<RenvoliaSoftwareVersionRelease> GetReleases(RenvoliaSoftwareVersionRelease.ReleaseTypes minimumReleaseType)
        {
            return GetReleases(null, null, minimumReleaseType);
        }

        /// <summary>
        /// Get a list of released versions from a starting version to the latest
        /// </summary>
        /// <param name="startingRelease"></param>
        /// <returns></returns>
        public List<RenvoliaSoftwareVersionRelease> GetReleases(RenvoliaSoftwareVersionRelease startingRelease, RenvoliaSoftwareVersionRelease.ReleaseTypes minimumReleaseType)
        {
            return GetReleases(startingRelease, null, minimumReleaseType);
        }

        /// <summary>
        /// Get a list of released versions from a starting version going to ending version
        /// </summary>
        /// <param name="startingRelease"></param>
        /// <param name="endingRelease"></param>
        /// <returns></returns>
        public List<RenvoliaSoftwareVersionRelease> GetReleases(RenvoliaSoftwareVersionRelease startingRelease, RenvoliaSoftwareVersionRelease endingRelease, RenvoliaSoftwareVersionRelease.ReleaseTypes minimumReleaseType)
        {
            // Returns a new list, so adding to or removing from the result doesn't change this
            // one; items keep this list's order.
            List<RenvoliaSoftwareVersionRelease> _releases = new List<RenvoliaSoftwareVersionRelease>();

            // A null start with a non-null end matches none of the branches below and yields an
            // empty list.
            if (startingRelease == null && endingRelease == null)
            {
                // Release types are compared in their enum order, so every type at or above the
                // minimum passes.
                _releases.AddRange(this.Where(x => x.ReleaseType >= minimumReleaseType));
            }
            else if (startingRelease != null && endingRelease == null)
            {
                // The strict > leaves the starting release itself out of the result.
                List<RenvoliaSoftwareVersionRelease> tmpreleases = this.Where(x => x.ReleaseType >= minimumReleaseType && x > startingRelease).ToList();
                _releases.AddRange(tmpreleases);
            }
            else if (startingRelease != null && endingRelease != null)
            {
                // Both bounds are strict, so neither endpoint is returned.
                List<RenvoliaSoftwareVersionRelease> tmpreleases = this.Where(x => x.ReleaseType >= minimumReleaseType && x > startingRelease && x < endingRelease).ToList();
                _releases.AddRange(tmpreleases);
            }
            return _releases;
        }

    }
}

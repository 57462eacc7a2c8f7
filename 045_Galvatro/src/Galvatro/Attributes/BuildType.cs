/*
 * Numbers build kinds from Normal (0) to Private (4); default(BuildType) is Normal.
 */
namespace Galvatro.Attributes
{
    #region enum type

    public enum BuildType
    {
        Normal = 0,
        PreRelease = 1,
        Debug = 2,
        Special = 3,
        Private = 4
    };

    #endregion
}

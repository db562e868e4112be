/*
 * Identifies the supported clinical systems by fixed numeric codes, with unknown set to -1.
 */
namespace TalmeFen.Config
{
    public enum ClinicalSystemId
    {
        emisweb = 24,
        systmone = 42,
        emispcs = 23,
        vision = 11,
        mock = 90,
        unknown = -1
    }
}

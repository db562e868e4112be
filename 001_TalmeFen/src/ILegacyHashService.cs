/*
 * Contract that hashes a string to a nullable int.
 */
namespace TalmeFen
{
    public interface ILegacyHashService
    {
        int? Hash(string pStr);
    }
}

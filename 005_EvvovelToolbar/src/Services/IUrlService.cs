/*
 * Turns an environment name into a URL string.
 */
namespace EvvovelToolbar.Services
{
    public interface IUrlService
    {
        public string GetUrl(string environment);
    }
}

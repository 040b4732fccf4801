/*
 * Contract for a feature page: name, title, postback handler and HTML fragment builder.
 */
namespace HSPI_HarmonyHub
{
    public interface IFeaturePage
    {
        string Name { get; }
        string Title { get; }
        string PostBackProc(string data, string user, int userRights);
        string GetHtmlFragment(string fragment);
    }
}

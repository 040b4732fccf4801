/*
 * Contract for plug-in web pages that Controller stores by Name and uses to route fragment
 * requests and form posts.
 */
namespace HSPI_Tuya
{
    public interface IFeaturePage
    {
        string Name { get; }
        string Title { get; }
        string PostBackProc(string data, string user, int userRights);
        string GetHtmlFragment(string fragment);
    }
}

// Stand-in for the HS3 SDK's page builder, the base of a plug-in's web pages.
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Web;

namespace Scheduler.PageBuilderAndMenu
{
    public partial class clsPageBuilder
    {
        public string PageName;
        public bool suppressDefaultFooter;
        public int RefreshIntervalMilliSeconds;
        /// <summary>Parts of the shown page to replace (element id, new html) and commands for the browser, both sent with the next postback answer.</summary>
        public NameValueCollection divToUpdate = new NameValueCollection();
        public NameValueCollection pageCommands = new NameValueCollection();
        readonly StringBuilder header = new StringBuilder(), body = new StringBuilder(), footer = new StringBuilder();

        public clsPageBuilder() { }
        public clsPageBuilder(string pageName) { PageName = pageName; }

        public void AddHeader(string html) => header.Append(html);
        public void AddBody(string html) => body.Append(html);
        public void AddFooter(string html) => footer.Append(html);
        public string BuildPage() => $"{header}{body}{footer}";
        public void reset() { header.Clear(); body.Clear(); footer.Clear(); }

        /// <summary>Answers a postback with the queued updates as JSON, as the browser's page script reads them, and clears them.</summary>
        public virtual string postBackProc(string page, string data, string user, int userRights)
        {
            string Json(NameValueCollection c, string kind) => string.Join(",", c.AllKeys.SelectMany(k => c.GetValues(k).Select(v =>
                $"{{\"{kind}\":\"{HttpUtility.JavaScriptStringEncode(k)}\",\"value\":\"{HttpUtility.JavaScriptStringEncode(v)}\"}}")));
            var answer = "[" + string.Join(",", new[] { Json(divToUpdate, "div"), Json(pageCommands, "command") }.Where(s => s != "")) + "]";
            divToUpdate.Clear();
            pageCommands.Clear();
            return answer;
        }
    }
}

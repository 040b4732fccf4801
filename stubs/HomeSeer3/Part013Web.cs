// Stand-in for the HS3 SDK: additions that part 013's web pages use.
using System.Web;

namespace Scheduler
{
    public partial class clsJQuery
    {
        /// <summary>A dialog for the element id: its content, heading and OK button (the browser script of HomeSeer is not rebuilt).</summary>
        public static string AddDialog(string id, string content, int dialogWidth, bool modal, string pageName, string onClose, string title, string okText,
            int width = -1, int height = -1, bool autoOpen = false, bool closeOnEscape = true, bool postOnOk = true)
            => $"<div class=\"dialog\" data-for=\"{id}\" title=\"{HttpUtility.HtmlAttributeEncode(title)}\">{content}<button type=\"submit\">{HttpUtility.HtmlEncode(okText)}</button></div>";

        public partial class jqSlidingTab
        {
            public jqSlidingTab(string name, string pageName) : this(name, pageName, false) { }
        }

        /// <summary>The heading of a sliding tab, as shown when it is open and when it is closed.</summary>
        public partial class TabName
        {
            public string Selected = "", Unselected = "";
        }
    }
}

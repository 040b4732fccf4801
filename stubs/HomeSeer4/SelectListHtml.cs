// Stand-in for the HS4 SDK: what part 011 (Tuya) needs beyond the rest of stubs/HomeSeer4.
namespace HomeSeer.PluginSdk.Types
{
    /// <summary>Part 011 imports this namespace and calls nothing in it; this gives it one type.</summary>
    internal static class TypesNamespace
    {
    }
}

namespace HomeSeer.Web
{
    /// <summary>Part 011 imports this namespace and calls nothing in it; this gives it one type.</summary>
    internal static class WebNamespace
    {
    }
}

namespace HomeSeer.Jui.Views
{
    public partial class SelectListView
    {
        public SelectListView(string id, string name, System.Collections.Generic.List<string> options, HomeSeer.Jui.Types.ESelectListType selectListType, int selection)
            : this(id, name, options, selectListType)
        {
            Selection = selection;
        }

        /// <summary>The view as an HTML form field: a label and a select list whose option values are the indexes.</summary>
        public string ToHtml()
        {
            var html = new System.Text.StringBuilder();
            html.AppendFormat("<label for=\"{0}\">{1}</label><select id=\"{0}\" name=\"{0}\">", Id, System.Net.WebUtility.HtmlEncode(Name));
            for (int i = 0; i < Options.Count; i++)
                html.AppendFormat("<option value=\"{0}\"{1}>{2}</option>", i, i == Selection ? " selected" : "", System.Net.WebUtility.HtmlEncode(Options[i]));
            return html.Append("</select>").ToString();
        }
    }
}

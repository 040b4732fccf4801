/*
 * Runs a HomeSeer feature page that lets the user pick a Tuya region and mobile app, then
 * completes an authorization-code exchange through the Controller. GetHtmlFragment renders the two
 * drop-downs, preselected from the controller's current Region and Schema. PostBackProc handles
 * two kinds of post. A region choice stores region and schema on the controller and returns the
 * authorization URL. A returned code is exchanged for a token, which then starts data reading.
 * Each outcome is reported back as a short plain-text string, and exceptions are logged rather
 * than thrown.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Web;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.Web;
using Newtonsoft.Json;
using TuyaApi;

namespace HSPI_Tuya
{
    internal class AuthorizePage : IFeaturePage
    {
        /// <summary>
        /// Taken from Controller.GetInstance(), the same call the cloud status page uses, so
        /// region, schema and client are read from and written to that shared object.
        /// </summary>
        Controller _controller = Controller.GetInstance();

        public string Name => "authorize.html";

        public string Title => "Authorize";

        public string GetHtmlFragment(string fragment)
        {
            string htmlResult = "";
            switch (fragment)
            {
                case "region-select":
                    List<string> regionList = Enum.GetNames(typeof(ERegion)).ToList();
                    // Selection is the position of the current region's name in the enum name
                    // list; FindIndex gives -1 if no name matches.
                    htmlResult= new SelectListView("region-select", "Region", regionList, ESelectListType.DropDown, -1){
                        Selection = regionList.FindIndex(s => s == _controller.Region.ToString())
                    }.ToHtml();
                    break;

                case "schema-select":
                    // relax, we know this list. No time wasted figuring out the actual enum name or ignoring case
                    // just hard coded names from where the user can choose
                    List<string> schemaList = new List<string>() { "HS Mobile", "Tuya Smart" };
                    SelectListView sv = new SelectListView("schema-select", "Mobile App", schemaList, ESelectListType.DropDown, -1);
                    // Any schema other than "tuyasmart" selects index 0, "HS Mobile".
                    sv.Selection = _controller.Schema == "tuyasmart" ? 1 : 0;
                    htmlResult = sv.ToHtml();
                    break;

                default:
                    htmlResult = "error: unknown fragment " + fragment; break;
            }
            return htmlResult;
        }

 
        public string PostBackProc(string data, string user, int userRights)
        {
            string htmlResult = "";
            // data is a URL-encoded form body, and which key is present chooses the branch below.
            NameValueCollection parts = HttpUtility.ParseQueryString(data);
            if (parts["region-select"] != null)
            {
                try
                {
                    int[] regionValues = (int[])Enum.GetValues(typeof(ERegion));
                    // The posted value is used as an index into the enum's declared values, which
                    // are in the same order as the names shown in the drop-down. A non-numeric or
                    // out-of-range index throws and ends in the catch.
                    _controller.Region = (ERegion)regionValues[Convert.ToInt32(parts["region-select"])];
                    _controller.Schema = "tuyasmart";

                    // The "authorization-url=" prefix sets a success reply apart from the error
                    // strings returned on the other paths.
                    htmlResult = "authorization-url=" + _controller.GetAuthorizationUrl();
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                    htmlResult = "error while getting authorization URL";
                }
            }
            else if (parts["code"] != null)
            {
                Token token = null;
                try
                {
                    token = _controller.Client.GetAccessToken(parts["code"]);
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                    htmlResult = "error while getting access token";
                 }
                // A failed exchange leaves token null, so the catch's error text is returned and
                // StartReadingData is not called.
                if (token!=null)
                {
                    try
                    {
                        _controller.StartReadingData(token);
                        htmlResult = "ok";
                    }
                    catch (Exception ex)
                    {
                        Logger.LogError(ex.Message);
                        Logger.LogTrace(ex.ToString());
                        htmlResult = "error while reading data from Tuya";
                    }
                }
            }
            else
            {
                htmlResult = "error: unexpected postback";
            }
            return htmlResult;
        }
    }
}

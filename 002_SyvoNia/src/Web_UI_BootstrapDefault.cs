/*
 * Handles dashboard postbacks from the web UI. The query string is parsed, and its "action" value
 * picks one branch. Each branch edits the current user's dashboards or widgets, starts or stops a
 * background poll thread, starts a camera recording, or re-renders card HTML. Nothing is returned;
 * a branch reports back by adding entries to the class's pageCommands, pageCommandsPre and
 * divToUpdate collections. Most branches fetch the user's dashboard set from gDashboardManager,
 * keyed by Global_UtilsHS4.functions.user. Card editing takes two steps: edit_device_card and the
 * move_feature actions reorder a working list, AllFeaturesTemp, which the save_*_card_edits
 * actions then commit.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SyvoNia
{
    public partial class Web_UI_BootstrapDefault : Scheduler.PageBuilderAndMenu.clsPageBuilder
    {
        /// <summary>
        /// Runs once per postback. The session header is read and stored in
        /// functions.current_session before dispatch, and update_status later uses the same value
        /// to find the session's queue of changed devices. Most branches catch and drop their own
        /// exceptions, so a failing action usually still sends whatever commands were added before
        /// the failure.
        /// </summary>
        private void DashboardPost(ref Scheduler.StateObject state, string querystring)
        {
            // Stays -1 when the request has no "ref" key; only the control branch reads it.
            int refernum = -1;
            System.Collections.Specialized.NameValueCollection parts = null;
            string session_local = "";

            try
            {
                // If the header lookup throws, session_local keeps its empty value, and
                // update_status then looks that empty string up in SessionsList.
                session_local = Global_Vars.gWebServer.GetHeaderByName(ref state, "sessionlocal");
                // Set before any action runs, so code called later in this request reads this
                // session value from the shared field.
                Global_UtilsHS4.functions.current_session = session_local;
            }
            catch (Exception ex)
            {
                // ignore exception - session_local will be empty
            }

            // Lookups on the result return null for absent keys, which several branches depend on:
            // an unchecked checkbox is simply absent and compares unequal to "on".
            parts = System.Web.HttpUtility.ParseQueryString(querystring);
            if (parts["ref"] != null)
                refernum = Convert.ToInt32(parts["ref"]);

            // A missing or unknown action matches no case, and the method ends without adding any
            // command.
            switch (parts["action"])
            {
                case "pollbackdb":
                    try
                    {
                        // Any exception, including one from pollth still being null, is caught, so
                        // the redirect below is still queued.
                        pollth.Abort();
                    }
                    catch (Exception ex)
                    { }
                    string db_name = parts["dashboard_name"];
                    // The dashboard name is not URL-encoded.
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" + db_name);
                    break;
                case "polldb":
                    string dashboard_nameb = parts["dashboard_name"];
                    // The earlier thread is aborted before the field is overwritten, since
                    // afterward this object keeps no reference to it; abort failures are ignored.
                    if (pollth != null) { try { pollth.Abort(); } catch (Exception ex) { } }
                    // Thread.Start passes its argument as object, so the lambda casts it back; a
                    // missing dashboard_name arrives as null.
                    pollth = new System.Threading.Thread(dashboardName => PollThreadDB((string)dashboardName));
                    pollth.Start(dashboard_nameb);
                    // The client moves to the poll page while PollThreadDB runs on its own thread.
                    pageCommands.Add("newpage", "/poll.html");
                    break;
                case "record":
                    try
                    {
                        // Both flags are bools, so the non-short-circuit & gives the same result
                        // as &&. The warning appears only when local keeping and uploading are
                        // both off; either one being on lets the recording start.
                        if (!Global_Vars.gKeepRecordings & !Global_Vars.gUploadRecordings)
                            pageCommands.Add("popwarningmessage", "Cannot record, enable 'Save Recordings Locally' in Setup");
                        else
                        {
                            string camid = parts["camid"];
                            // The property is read by reflection on the server object's runtime
                            // type, so no compile-time reference to that type is needed. If the
                            // property or the method below is absent, the exception falls to the
                            // empty catch and no message is shown.
                            object foscam = Scheduler.Global_Vars2.HST_Server.GetType().InvokeMember("FoscamAccess", System.Reflection.BindingFlags.GetProperty | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public, null, Scheduler.Global_Vars2.HST_Server, null);
                            // Arguments are the camera id, a duration of 10 (matching the "10
                            // Second" message) and a label.
                            object[] capture_args = new object[] { parts["camid"], 10, "From Dashboard View" };
                            foscam.GetType().InvokeMember("StartVideoCapture", System.Reflection.BindingFlags.InvokeMethod | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public, null, foscam, capture_args);
                            // InvokeMember writes by-reference outputs back into the argument
                            // array, so element 0 holds any value the call assigned to its first
                            // parameter. The string cast throws into the catch if that value is
                            // not a string.
                            parts["camid"] = (string)capture_args[0];
                            pageCommands.Add("popsuccessmessage", "10 Second recording started...");
                        }
                    }
                    catch (Exception ex)
                    { }
                    break;
                case "delete_dashboard":
                    try
                    {
                        string dashboard_id = parts["dashboard_id"];
                        var dblist = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        // A failed lookup or delete is swallowed, and the client is still sent to
                        // devices.html.
                        dblist.DeleteDashboard(dashboard_id);
                    }
                    catch (Exception ex) { }
                    pageCommands.Add("newpage", "devices.html");
                    break;
                case "save_dashboard_settings":
                    // Holds the name for the final redirect; it is replaced by the new name after
                    // a successful rename.
                    string db_namec = parts["dashboard_name"];
                    string new_name = "";
                    HomeSeerMobile.Model.Dashboards.Dashboard dashboard;
                    try
                    {
                        string dashboard_id = parts["dashboard_id"];
                        // The dashboard is found by id, while dblist supplies the name check and
                        // the default clearing for the same user.
                        dashboard = Global_UtilsHS4.functions.dashboard_by_id(dashboard_id);
                        var dblist = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        if (dashboard != null)
                        {
                            new_name = parts["rename_dashboard"];
                            if (!Global_Utils.StringIsNullOrEmpty(ref new_name))
                            {
                                // The names are compared in lower case, so a change of case only,
                                // such as "Kitchen" to "kitchen", skips both the duplicate check
                                // and the rename.
                                if (db_namec.ToLower() != new_name.ToLower())
                                {
                                    if (dblist.DashboardNameExists(new_name))
                                    {
                                        pageCommands.Add("popwarningmessage", "Dashboard name already exists, please choose another");
                                        // Returns with only the warning queued; no redirect is
                                        // sent and nothing has been changed yet.
                                        return;
                                    }
                                    dashboard.Name = new_name;
                                    db_namec = new_name;
                                }
                            }

                            // Convert.ToInt32 turns a missing value into 0. A non-numeric one
                            // throws to the outer catch, which skips the save but still reaches
                            // the redirect.
                            int dlayout = Convert.ToInt32(parts["dashboard_layout"]);
                            // Only negative values are turned away here; the cast below accepts
                            // any non-negative int.
                            if (dlayout < 0)
                            {
                                pageCommands.Add("popwarningmessage", "Invalid dashboard layout selected");
                                return;
                            }
                            dashboard.Layout = (HomeSeerMobile.Model.Dashboards.DASHBOARD_LAYOUT)dlayout;

                            // Unchecked checkboxes are not posted, so the flag is reset first and
                            // set only on "on". The list's default is cleared before this
                            // dashboard is marked.
                            dashboard.Default = false;
                            if (parts["default_dashboard"] == "on")
                            {
                                dblist.ClearDefaultDashboard();
                                dashboard.Default = true;
                            }

                            try
                            {
                                // A save failure is ignored, and the redirect still follows.
                                Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).SaveDashboards();
                            }
                            catch (Exception ex) { }
                        }
                    }
                    catch (Exception ex) { }

                    // Uses the possibly renamed name, so the page opened matches the dashboard
                    // just saved.
                    pageCommands.Add("newpage", "dashboard.html?dashboard=" + db_namec);
                    break;
                case "control":
                    // refernum is -1 when no ref was posted.
                    ControlDeviceLocal(refernum, parts, session_local);
                    break;
                case "card_up":
                case "card_down":
                    // move the card up or down
                    HomeSeerUtil.DashboardManager.UserDashboards udb;
                    string widget_id = parts["widget_id"];
                    try
                    {
                        udb = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        // Fetched before reordering, so both the moved card and its swapped
                        // neighbour can be re-rendered.
                        var wid = udb.WidgetById(widget_id);
                        HomeSeerMobile.Model.Dashboards.Widgets.Widget widget2 = null;

                        if (parts["action"] == "card_up")
                        {
                            // The call reports whether a move happened and hands back, through
                            // widget2, the card that traded places. Only then are both cards
                            // redrawn, with 0 passed as the device ref.
                            if (udb.WidgetOrderUp(widget_id, ref widget2))
                            {
                                UpdateStatusDivsDashboard(state, 0, wid);
                                UpdateStatusDivsDashboard(state, 0, widget2);
                            }
                        }
                        else
                        {
                            if (udb.WidgetOrderDown(widget_id, ref widget2))
                            {
                                UpdateStatusDivsDashboard(state, 0, wid);
                                UpdateStatusDivsDashboard(state, 0, widget2);
                            }
                        }
                        // The main dashboard is rebuilt from a query-style string naming the
                        // card's dashboard, the same shape dashboard_main_html passes in its whole
                        // query string. Any failure in this branch is swallowed and nothing is
                        // queued.
                        UpdateDashboardMain(ref state, "dashboard=" + udb.DashboardNameById(wid.DashboardId));
                    }
                    catch (Exception ex)
                    {

                    }
                    break;
                case "edit_device_card":
                    HomeSeerUtil.DashboardManager.UserDashboards udb2;
                    string widget_id2 = parts["widget_id"];
                    try
                    {
                        udb2 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        string qstring = "widget_id=" + parts["widget_id"];
                        // The direct cast throws if the widget is not a device widget; the catch
                        // then leaves the dialog un-updated.
                        HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget widget = (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)udb2.WidgetById(widget_id2);
                        // Builds the working list that the move_feature actions reorder and the
                        // save action commits. FeatureProperties must be a class, since its Order
                        // is assigned inside a foreach later, so this list holds the same objects
                        // as AllFeatures, not copies.
                        widget.AllFeaturesTemp = widget.AllFeatures.Values.ToList();
                        // Sorted by Order so that list positions match Order values, which the
                        // move_feature swap relies on.
                        widget.AllFeaturesTemp = widget.AllFeaturesTemp.Select(x => x).OrderBy(p => p.Order).ToList();
                        // The dialog template is read from disk on every call and rendered with
                        // the widget id as its query string. The HTML goes into divToUpdate under
                        // the dialog's element id.
                        string divoutput = Global_Vars.gWebServer.TemplateFile(ref state, System.IO.File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\dashboard_cards\\card_device_dialogs_features.html")), qstring, "");
                        divToUpdate.Add("edit_device_dialog_features_" + widget_id2, divoutput);
                    }
                    catch (Exception ex)
                    { }
                    break;
                case "move_feature_up":
                case "move_feature_down":
                    string widget_id3 = parts["widget_id"];
                    HomeSeerUtil.DashboardManager.UserDashboards udb3;

                    try
                    {
                        // A missing index converts to 0.
                        int index = Convert.ToInt32(parts["index"]);
                        udb3 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                        List<HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties> new_flist = new List<HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties>();
                        HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget widget = (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)udb3.WidgetById(widget_id3);
                        // new_flist starts as a copy of the working list sorted by Order. The swap
                        // writes into it while reading the unchanged working list by position.
                        foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feat in widget.AllFeaturesTemp)
                            new_flist.Add(feat);
                        new_flist = new_flist.Select(x => x).OrderBy(p => p.Order).ToList();

                        // Example: with working list [A,B,C] and index 1, moving up sets
                        // new_flist[0]=B and new_flist[1]=A, giving [B,A,C]. Moving up at index 0,
                        // or down at the last index, indexes past the list and throws. The catch
                        // then leaves the order and the dialog unchanged.
                        for (int i = 0; i <= widget.AllFeaturesTemp.Count - 1; i++)
                            if (i == index)
                            {
                                if (parts["action"] == "move_feature_up")
                                {
                                    new_flist[i - 1] = widget.AllFeaturesTemp.ElementAt(i);
                                    new_flist[i] = widget.AllFeaturesTemp.ElementAt(i - 1);
                                }
                                else
                                {
                                    new_flist[i + 1] = widget.AllFeaturesTemp.ElementAt(i);
                                    new_flist[i] = widget.AllFeaturesTemp.ElementAt(i + 1);
                                }
                                break;
                            }

                        // Renumbers Order 0, 1, 2, … in the new sequence, so [B,A,C] becomes B=0,
                        // A=1, C=2. Since the objects are shared, the Order on the AllFeatures
                        // entries changes too.
                        int ordnumb = 0;
                        foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feat in new_flist)
                        {
                            feat.Order = ordnumb;
                            ordnumb++;
                        }
                        new_flist = new_flist.Select(x => x).OrderBy(p => p.Order).ToList();
                        // The new order lives only in the working list until a save action
                        // rebuilds AllFeatures from it.
                        widget.AllFeaturesTemp = new_flist;
                        // The features dialog is re-rendered so the client sees the new order.
                        string qstring = "widget_id=" + parts["widget_id"];
                        string divoutput = Global_Vars.gWebServer.TemplateFile(ref state, System.IO.File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\dashboard_cards\\card_device_dialogs_features.html")), qstring, "");
                        divToUpdate.Add("edit_device_dialog_features_" + widget_id3, divoutput);
                    }
                    catch (Exception ex)
                    { }
                    break;
                case "delete_card":
                    HomeSeerUtil.DashboardManager.UserDashboards udb4;
                    string widget_id4 = parts["widget_id"];
                    try
                    {
                        udb4 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        // Failures are swallowed, and REFRESH is queued either way, so the client
                        // reloads.
                        udb4.DeleteWidget(widget_id4);
                    }
                    catch (Exception ex)
                    { }
                    pageCommands.Add("REFRESH", "TRUE");
                    break;
                case "clear_all":
                    string widget_id5 = null;
                    HomeSeerUtil.DashboardManager.UserDashboards udb5;

                    // The posted form names its widget-id field with a suffix. The first key with
                    // the prefix is taken, and its value, not its suffix, is used as the id.
                    foreach (string key in parts.Keys)
                    {
                        if (key.StartsWith("device_card_widget_id_"))
                        {
                            widget_id5 = parts[key];
                            break;
                        }
                    }
                    // This branch has no try, so an exception here, or from the DeviceWidget cast
                    // if the id belongs to another widget type, leaves the method.
                    udb5 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                    HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget widget3 = (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)udb5.WidgetById(widget_id5);
                    if (widget3 != null)
                    {
                        // Turns off every card-level and feature display flag on the widget
                        // object; the REFRESH then makes the client reload.
                        widget3.ShowName = false;
                        widget3.ShowLocation2 = false;
                        widget3.ShowLocation1 = false;
                        widget3.ShowFeatureBar = false;
                        foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feature in widget3.AllFeatures.Values)
                        {
                            feature.ShowName = false;
                            feature.ShowStatusText = false;
                            feature.ShowControls = false;
                        }
                    }
                    pageCommands.Add("REFRESH", "TRUE");
                    break;

                case "toggle_dashboard_edit":
                    HomeSeerUtil.DashboardManager.UserDashboards udb6;
                    try
                    {
                        udb6 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

                        // Flips the edit-mode flag kept on the user's dashboard set, then reloads
                        // the page so cards draw in the new mode.
                        udb6.EditMode = !udb6.EditMode;
                    }
                    catch (Exception ex) { }
                    pageCommands.Add("REFRESH", "TRUE");
                    break;
                case "save_device_card_edits":
                    HomeSeerUtil.DashboardManager.UserDashboards udb7;
                    string widget_id6 = null;
                    // Same prefix scan as clear_all. This branch also runs without a try, so a
                    // failed lookup or cast throws out of the method.
                    foreach (string key in parts.Keys)
                    {
                        if (key.StartsWith("device_card_widget_id_"))
                        {
                            widget_id6 = parts[key];
                            break;
                        }
                    }

                    udb7 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                    var wgt = (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)udb7.WidgetById(widget_id6);
                    if (wgt != null)
                    {
                        // All flags are cleared first because unchecked checkboxes are absent from
                        // the post; each one posted as "on" is then set back.
                        wgt.ShowName = false;
                        wgt.ShowLocation2 = false;
                        wgt.ShowLocation1 = false;
                        wgt.ShowFeatureBar = false;
                        if (parts["show_feature_bar_" + widget_id6] == "on")
                            wgt.ShowFeatureBar = true;
                        if (parts["show_name_" + widget_id6] == "on")
                            wgt.ShowName = true;
                        if (parts["show_location2_" + widget_id6] == "on")
                            wgt.ShowLocation2 = true;
                        if (parts["show_location1_" + widget_id6] == "on")
                            wgt.ShowLocation1 = true;
                        // Each feature is hidden first and then shown only if its own
                        // "show_feature_<widget>!<ref>" checkbox was posted.
                        foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feature in wgt.AllFeatures.Values)
                        {
                            feature.ShowFeature = false;
                            string featref = "";
                            // Scans the posted keys that contain "!" and takes the text after the
                            // first "!". The scan stops at a key whose text equals this feature's
                            // ref. Otherwise featref ends as "0" if any such key was seen, or ""
                            // if none was.
                            foreach (string postkey in parts.Keys)
                            {
                                if (postkey.Contains("!"))
                                {
                                    try
                                    {
                                        featref = postkey.Split('!')[1];
                                        if (featref == feature.Ref.ToString())
                                        {
                                            break;
                                        }
                                        else
                                            featref = 0.ToString();
                                    }
                                    catch (Exception ex) { }
                                }
                            }
                            // Example: key show_feature_w1!12=on with feature ref 12 gives featref
                            // "12", and the lookup finds "on". A feature with ref 15 and no key of
                            // its own gives "0", looks up show_feature_w1!0, gets null and stays
                            // hidden.
                            if (featref != "")
                                if (parts["show_feature_" + widget_id6 + "!" + featref] == "on")
                                    feature.ShowFeature = true;
                        }
                        // AllFeaturesTemp is set only after the features dialog has been opened.
                        // When it is set, AllFeatures is rebuilt in the working list's order,
                        // keyed by ref text. The ShowFeature flags just set carry over because
                        // both collections hold the same objects.
                        if (wgt.AllFeaturesTemp != null)
                        {
                            wgt.AllFeatures.Clear();
                            foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feature in wgt.AllFeaturesTemp)
                            {
                                wgt.AllFeatures.Add(feature.Ref.ToString(), feature);
                            }
                        }

                        // Persists the widget, then renders the device card template with the
                        // device ref and widget id and queues it to replace that card's element.
                        // Rendering here is not wrapped in a try.
                        udb7.SaveWidget(wgt);

                        string divoutput = Global_Vars.gWebServer.TemplateFile(ref state, System.IO.File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\dashboard_cards\\card_device.html")), "ref=" + wgt.DeviceRef.ToString() + "&widget_id=" + wgt.Id, "");
                        divToUpdate.Add("card_update_" + wgt.Id, divoutput);
                    }
                    break;
                // Follows the same pattern as device card edits, with the thermostat field prefix
                // and extra thermostat flags.
                case "save_thermostat_card_edits":
                    HomeSeerUtil.DashboardManager.UserDashboards udb10;
                    string widget_id9 = null;
                    foreach (string key in parts.Keys)
                    {
                        if (key.StartsWith("thermostat_card_widget_id_"))
                        {
                            widget_id9 = parts[key];
                            break;
                        }
                    }

                    udb10 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                    // The direct cast throws if the id belongs to another widget type; there is no
                    // try in this branch.
                    var wgt10 = (HomeSeerMobile.Model.Dashboards.Widgets.ThermostatWidget)udb10.WidgetById(widget_id9);
                    if (wgt10 != null)
                    {
                        wgt10.ShowName = false;
                        wgt10.ShowLocation2 = false;
                        wgt10.ShowLocation1 = false;
                        wgt10.ShowFeatureBar = false;
                        wgt10.ShowTemperature = false;
                        wgt10.ShowHeatControls = false;
                        wgt10.ShowCoolControls = false;
                        wgt10.ShowModeControls = false;
                        wgt10.ShowFanModeControls = false;

                        if (parts["show_feature_bar_" + widget_id9] == "on")
                            wgt10.ShowFeatureBar = true;
                        if (parts["show_name_" + widget_id9] == "on")
                            wgt10.ShowName = true;
                        if (parts["show_temperature_" + widget_id9] == "on")
                            wgt10.ShowTemperature = true;
                        if (parts["show_location2_" + widget_id9] == "on")
                            wgt10.ShowLocation2 = true;
                        if (parts["show_location1_" + widget_id9] == "on")
                            wgt10.ShowLocation1 = true;
                        if (parts["show_heat_controls_" + widget_id9] == "on")
                            wgt10.ShowHeatControls = true;
                        if (parts["show_cool_controls_" + widget_id9] == "on")
                            wgt10.ShowCoolControls = true;
                        if (parts["show_mode_controls_" + widget_id9] == "on")
                            wgt10.ShowModeControls = true;
                        if (parts["show_fan_mode_controls_" + widget_id9] == "on")
                            wgt10.ShowFanModeControls = true;

                        // Feature visibility is resolved exactly as in save_device_card_edits: the
                        // "!" keys are scanned for the feature's ref, then its show_feature
                        // checkbox is checked.
                        foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feature in wgt10.AllFeatures.Values)
                        {
                            feature.ShowFeature = false;
                            string featref = "";
                            foreach (string postkey in parts.Keys)
                            {
                                if (postkey.Contains("!"))
                                {
                                    try
                                    {
                                        featref = postkey.Split('!')[1];
                                        if (featref == feature.Ref.ToString())
                                        {
                                            break;
                                        }
                                        else
                                            featref = 0.ToString();
                                    }
                                    catch (Exception ex) { }
                                }
                            }
                            if (featref != "")
                                if (parts["show_feature_" + widget_id9 + "!" + featref] == "on")
                                    feature.ShowFeature = true;
                        }
                        // Commits the working feature order the same way as for device cards.
                        if (wgt10.AllFeaturesTemp != null)
                        {
                            wgt10.AllFeatures.Clear();
                            foreach (HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties feature in wgt10.AllFeaturesTemp)
                            {
                                wgt10.AllFeatures.Add(feature.Ref.ToString(), feature);
                            }
                        }

                        udb10.SaveWidget(wgt10);

                        // Renders the thermostat card template for this device and widget.
                        string divoutput = Global_Vars.gWebServer.TemplateFile(ref state, System.IO.File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\dashboard_cards\\card_thermostat.html")), "ref=" + wgt10.DeviceRef.ToString() + "&widget_id=" + wgt10.Id, "");
                        divToUpdate.Add("card_update_" + wgt10.Id, divoutput);
                    }
                    break;
                // Media cards have no feature list, so only the card-level flags are reset and
                // then set from the posted checkboxes.
                case "save_media_card_edits":
                    HomeSeerUtil.DashboardManager.UserDashboards udb8;
                    string widget_id7 = null;
                    foreach (string key in parts.Keys)
                    {
                        if (key.StartsWith("media_card_widget_id_"))
                        {
                            widget_id7 = parts[key];
                            break;
                        }
                    }

                    udb8 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                    var wgt2 = (HomeSeerMobile.Model.Dashboards.Widgets.MediaWidget)udb8.WidgetById(widget_id7);
                    if (wgt2 != null)
                    {
                        wgt2.ShowName = false;
                        wgt2.ShowLocation2 = false;
                        wgt2.ShowLocation1 = false;
                        wgt2.ShowFeatureBar = false;
                        wgt2.ShowArtwork = false;
                        wgt2.ShowPlayerControls = false;
                        wgt2.ShowPlayerStatus = false;
                        wgt2.ShowVolume = false;
                        if (parts["show_feature_bar_" + widget_id7] == "on")
                            wgt2.ShowFeatureBar = true;
                        if (parts["show_name_" + widget_id7] == "on")
                            wgt2.ShowName = true;
                        if (parts["show_location2_" + widget_id7] == "on")
                            wgt2.ShowLocation2 = true;
                        if (parts["show_location1_" + widget_id7] == "on")
                            wgt2.ShowLocation1 = true;
                        if (parts["show_artwork_" + widget_id7] == "on")
                            wgt2.ShowArtwork = true;
                        if (parts["show_player_controls_" + widget_id7] == "on")
                            wgt2.ShowPlayerControls = true;
                        if (parts["show_player_status_" + widget_id7] == "on")
                            wgt2.ShowPlayerStatus = true;
                        if (parts["show_volume_" + widget_id7] == "on")
                            wgt2.ShowVolume = true;

                        // Saved before rendering, so a render failure below does not lose the
                        // edits.
                        udb8.SaveWidget(wgt2);
                        try
                        {
                            string divoutput = Global_Vars.gWebServer.TemplateFile(ref state, System.IO.File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath + "\\html\\dashboard_cards\\card_media.html")), "ref=" + wgt2.DeviceRef.ToString() + "&widget_id=" + wgt2.Id, "");
                            divToUpdate.Add("card_update_" + wgt2.Id, divoutput);
                        }
                        catch (Exception ex)
                        {
                            // Unlike the other save branches, a render failure here is logged
                            // rather than thrown or silently dropped.
                            Global_Utils.WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Page error with dashboard media card: " + ex.Message);
                        }
                    }
                    break;
                // The camera card's id field uses the edit_camera_card_widget_id_ prefix, and only
                // the name flag is editable.
                case "save_camera_card_edits":
                    HomeSeerUtil.DashboardManager.UserDashboards udb11;
                    string widget_id10 = null;
                    foreach (string key in parts.Keys)
                    {
                        if (key.StartsWith("edit_camera_card_widget_id_"))
                        {
                            widget_id10 = parts[key];
                            break;
                        }
                    }

                    udb11 = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                    var wgt11 = (HomeSeerMobile.Model.Dashboards.Widgets.CameraWidget)udb11.WidgetById(widget_id10);
                    if (wgt11 != null)
                    {
                        wgt11.ShowName = false;
                        if (parts["show_name_" + widget_id10] == "on")
                            wgt11.ShowName = true;

                        udb11.SaveWidget(wgt11);
                    }
                    // Queued even when no widget matched, so the client reloads in every case that
                    // reaches here.
                    pageCommands.Add("REFRESH", "TRUE");
                    break;

                case "dashboard_main_html":
                    try
                    {
                        // Passes the full query string; failures are swallowed and nothing is
                        // queued.
                        UpdateDashboardMain(ref state, querystring);
                    }
                    catch (Exception ex)
                    { }
                    break;
                case "update_status":
                    try
                    {
                        // A missing count converts to 0; a non-numeric value throws to the outer
                        // catch, and nothing is queued.
                        int devices_to_check = Convert.ToInt32(parts["device_count"]);
                        string dashboardid = parts["dashboard_id"];
                        var dblist = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
                        // A session not found in SessionsList gets REFRESH, as does a session
                        // whose queue is null; an empty queue queues nothing.
                        if (Global_UtilsHS4.functions.SessionsList.ContainsKey(session_local))
                        {
                            System.Collections.Concurrent.ConcurrentQueue<int> ChangeQueue = Global_UtilsHS4.functions.SessionsList[session_local].ChangeQueue;
                            if (ChangeQueue != null && ChangeQueue.Count > 0)
                            {
                                // Drains the shared queue until it reports empty. A failed
                                // TryDequeue just repeats the test, and refs enqueued during the
                                // loop are drained too.
                                do
                                {
                                    if (ChangeQueue.TryDequeue(out var deviceref))
                                    {
                                        try
                                        {
                                            int associated_device = 0;
                                            int updated_device = 0;
                                            var update_device = Scheduler.Global_Utils.GetDeviceByRef(deviceref);
                                            if (update_device != null)
                                            {
                                                // Widgets hold the parent's ref, so for a child the
                                                // first associated device is the one to match, while
                                                // the child's ref is what gets redrawn. Example:
                                                // child 57, whose associated list starts with 40,
                                                // matches cards for 40 and redraws with 57. An empty
                                                // associated list throws into the per-item catch,
                                                // and that ref is dropped.
                                                if (update_device.HSRelationship == HomeSeerAPI.Enums.eRelationship.Child)
                                                {
                                                    updated_device = deviceref;
                                                    associated_device = update_device.HSAssociatedDevices[0];
                                                }
                                                else
                                                {
                                                    associated_device = deviceref;
                                                    updated_device = deviceref;
                                                }

                                                foreach (var widget in dblist.Widgets())
                                                {
                                                    // Check if updated device's widgets on dashboard
                                                    if (widget.DashboardId == dashboardid)
                                                    {
                                                        string test_ref = "";
                                                        // Only device, media and thermostat widgets carry a
                                                        // device ref; other types keep "" and never match a
                                                        // number's text.
                                                        switch (widget.Type)
                                                        {
                                                            case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Device:
                                                                try
                                                                {
                                                                    test_ref = ((HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)widget).DeviceRef;
                                                                }
                                                                catch (Exception ex)
                                                                { }
                                                                break;
                                                            case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Media:
                                                                try
                                                                {
                                                                    test_ref = ((HomeSeerMobile.Model.Dashboards.Widgets.MediaWidget)widget).DeviceRef;
                                                                }
                                                                catch (Exception ex)
                                                                { }
                                                                break;
                                                            case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Thermostat:
                                                                try
                                                                {
                                                                    test_ref = ((HomeSeerMobile.Model.Dashboards.Widgets.ThermostatWidget)widget).DeviceRef;
                                                                }
                                                                catch (Exception ex)
                                                                { }
                                                                break;
                                                        }
                                                        if (test_ref == associated_device.ToString() && widget.DashboardId == dashboardid)
                                                        {
                                                            // Tooltips on the device's control element are
                                                            // hidden through pageCommandsPre, which is separate
                                                            // from pageCommands, before the card div is
                                                            // replaced. The inittooltips command after the loop
                                                            // sets them up again.
                                                            pageCommandsPre.Add("hidetooltips", "#controldevice_" + associated_device.ToString());
                                                            UpdateStatusDivsDashboard(state, updated_device, widget);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        catch (Exception ex) { }
                                    }
                                } while (!ChangeQueue.IsEmpty);

                                // Added once per drained batch rather than once per card.
                                pageCommands.Add("inittooltips", "");
                            }
                            else if (ChangeQueue == null)
                                pageCommands.Add("REFRESH", "");
                        }
                        else
                            pageCommands.Add("REFRESH", "");
                    }
                    catch (Exception ex)
                    { }
                    break;
            }
        }
    }
}

/*
 * Each test drives the dashboard page through PostDashboard with a form-encoded body, as a browser
 * would, and checks the JSON answer's "pre", "divs" and "commands" objects. A test instance starts
 * a StandInHost, points the global dashboard manager at a new temporary folder, and creates a
 * "Home" dashboard for the host's user, on which Card saves widgets. Reloaded builds a second
 * manager over the same folder, so its assertions see only what was written to disk. Form rebuilds
 * a post from html the page returned, so some edits go through the same fields the page renders.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using HomeSeer3.StandIn;
using HomeSeerAPI;
using HomeSeerMobile.Model.Dashboards;
using HomeSeerMobile.Model.Dashboards.Widgets;
using HomeSeerUtil;
using Newtonsoft.Json.Linq;
using Scheduler;
using Xunit;

/// <summary>The dashboard page's posts, as the stand-in web server hands them on.</summary>
public class DashboardPageTests
{
    /// <summary>
    /// xUnit makes a new instance of the class for each Fact, so every test gets its own host,
    /// folder, session and Home dashboard.
    /// </summary>
    readonly StandInHost host = StandInHost.Start(null);
    /// <summary>
    /// A unique folder per test keeps the dashboards one test saves out of the next; the "N" format
    /// writes the Guid as 32 hex digits without dashes.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "dashboards-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Post sends this session in the "sessionlocal" header; its ChangeQueue is what update_status
    /// drains and what the poll thread fills.
    /// </summary>
    readonly string session = Global_UtilsHS4.functions.NewSession();
    /// <summary>
    /// The same user object the page works on, so flags set here, such as EditMode, take effect on
    /// the next post without saving.
    /// </summary>
    readonly DashboardManager.UserDashboards user;
    readonly Dashboard home;

    public DashboardPageTests()
    {
        // Climbs from the test output directory until a parent holds an "html" folder; the loop
        // has no other stop.
        var dir = AppContext.BaseDirectory;
        while (!Directory.Exists(Path.Combine(dir, "html")))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
        Global_Vars2.gExePath = dir;
        // Assigned to the global that the page reads, so every post in this test sees dashboards
        // stored under the temporary folder.
        Global_Vars.gDashboardManager = new DashboardManager(folder);
        user = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));
        home = user.AddDashboard("Home");
    }

    JObject Post(string body, string sessionLocal = null)
    {
        var state = new StateObject();
        state.Headers["sessionlocal"] = sessionLocal ?? session;
        // The page object lives on the global web server, so it is shared across posts within a
        // test.
        return JObject.Parse(Global_Vars.gWebServer.DashboardPage.PostDashboard(ref state, body));
    }

    /// <summary>
    /// Device makes a device whose legacy Device_API is api (0 unless given), with the pairs 0 =
    /// "Off" and 100 = "On"; so a card shows "Setpoint: Off" until the value is set to 100.
    /// </summary>
    int Device(string name, int api = 0)
    {
        var dvRef = host.NewDeviceRef(name);
        // PluginLegacyTypeUtil reads this Device_API: the thermostat capability becomes type 8 and
        // music becomes type 10, which decides the card drawn.
        host.GetDeviceByRef(dvRef).DeviceType_Set[host] = new DeviceTypeInfo_m.DeviceTypeInfo { Device_API = api };
        host.DeviceVSP_AddPair(dvRef, new VSVGPairs.VSPair(ePairStatusControl.Both) { Value = 0, Status = "Off" });
        host.DeviceVSP_AddPair(dvRef, new VSVGPairs.VSPair(ePairStatusControl.Both) { Value = 100, Status = "On" });
        return dvRef;
    }

    T Card<T>(T widget, string dashboardId = null) where T : Widget
    {
        widget.DashboardId = dashboardId ?? home.Id;
        user.SaveWidget(widget);
        return widget;
    }

    /// <summary>What a browser posts from the html's form for this action: hidden fields, and ticked boxes as "on".</summary>
    static string Form(string html, string action)
        => "action=" + action + string.Concat(Regex.Matches(Regex.Match(html, $"postForm\\(this, '{action}'\\).*?</form>", RegexOptions.Singleline).Value,
            "<input type=\"(?:hidden|checkbox)\" name=\"([^\"]*)\" (?:value=\"([^\"]*)\"|checked)").Cast<Match>().Select(m => $"&{m.Groups[1]}={(m.Groups[2].Success ? m.Groups[2].Value : "on")}"));

    /// <summary>
    /// Only a new DashboardManager over the folder shows what was persisted, as opposed to the
    /// in-memory objects held by user and home.
    /// </summary>
    DashboardManager.UserDashboards Reloaded() => new DashboardManager(folder).GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user));

    [Fact]
    public void DashboardSettingsAreSavedAndANameInUseIsRefused()
    {
        var other = user.AddDashboard("Other");
        other.Default = true;
        // Renames Home to Main, sets layout 1 and ticks default; the answer sends the browser to
        // the renamed dashboard.
        var answer = Post($"action=save_dashboard_settings&dashboard_id={home.Id}&dashboard_name=Home&rename_dashboard=Main&dashboard_layout=1&default_dashboard=on");
        Assert.Equal("dashboard.html?dashboard=Main", (string)answer["commands"]["newpage"]);
        var saved = Reloaded().Dashboards();
        // Layout 1 is read back as DASHBOARD_LAYOUT.LIST.
        Assert.Equal(("Main", DASHBOARD_LAYOUT.LIST, true), (saved[0].Name, saved[0].Layout, saved[0].Default));
        Assert.False(saved[1].Default);

        // "other" differs from the existing "Other" only in case, yet it is refused with a
        // warning, and the posted layout 0 is not applied either.
        answer = Post($"action=save_dashboard_settings&dashboard_id={home.Id}&dashboard_name=Main&rename_dashboard=other&dashboard_layout=0");
        Assert.NotNull(answer["commands"]["popwarningmessage"]);
        Assert.Equal(("Main", DASHBOARD_LAYOUT.LIST), (home.Name, home.Layout));
        // A layout of -1 is refused with its own message, leaving LIST in place.
        answer = Post($"action=save_dashboard_settings&dashboard_id={home.Id}&dashboard_name=Main&dashboard_layout=-1");
        Assert.Equal("Invalid dashboard layout selected", (string)answer["commands"]["popwarningmessage"]);
        Assert.Equal(DASHBOARD_LAYOUT.LIST, home.Layout);
    }

    [Fact]
    public void EditModeTogglesAndTheMainHtmlShowsTheCardsWithTheirEditButtons()
    {
        var card = Card(new DeviceWidget(Device("Lamp").ToString()) { Name = "Lamp" });
        // The toggle answers with a REFRESH command and flips the user's EditMode.
        Assert.Equal("TRUE", (string)Post("action=toggle_dashboard_edit")["commands"]["REFRESH"]);
        Assert.True(user.EditMode);
        // In edit mode the main html wraps each card in a div card_update_{id} and adds buttons
        // that post card_up and similar actions for that card.
        var html = (string)Post("action=dashboard_main_html&dashboard=Home")["divs"]["dashboard-main-html"];
        Assert.Contains("id=\"card_update_" + card.Id + "\"", html);
        Assert.Contains("<h4>Lamp</h4>", html);
        Assert.Contains("action=card_up&widget_id=" + card.Id, html);
        Post("action=toggle_dashboard_edit");
        Assert.False(user.EditMode);
    }

    [Fact]
    public void DeletingADashboardRemovesItsCardsAndClearAllHidesACardsParts()
    {
        // Ref "1" is no device made by this test, so only the widget's own flags are checked here.
        var card = Card(new DeviceWidget("1"));
        card.AllFeatures["2"] = new DeviceWidget.FeatureProperties { Ref = 2 };
        // The field device_card_widget_id_{id} selects the card to clear; afterwards its name,
        // location and each feature's controls are hidden.
        Assert.Equal("TRUE", (string)Post($"action=clear_all&device_card_widget_id_{card.Id}={card.Id}")["commands"]["REFRESH"]);
        Assert.False(card.ShowName || card.ShowLocation1 || card.AllFeatures["2"].ShowControls);

        // Deleting the dashboard sends the browser to devices.html, and the reload shows its cards
        // were removed with it.
        Assert.Equal("devices.html", (string)Post($"action=delete_dashboard&dashboard_id={home.Id}")["commands"]["newpage"]);
        var saved = Reloaded();
        Assert.Empty(saved.Dashboards());
        Assert.Empty(saved.Widgets());
    }

    [Fact]
    public void CardsMoveUpAndDownAndAreDeleted()
    {
        var first = Card(new DeviceWidget(Device("A").ToString()));
        var second = Card(new MediaWidget(Device("B", (int)Enums.eCapabilities.CA_Music).ToString()));
        // Moving the first card down swaps the two; the answer redraws the card it swapped with,
        // here a media card, which shows Volume.
        var answer = Post("action=card_down&widget_id=" + first.Id);
        Assert.Equal(new[] { second.Id, first.Id }, Reloaded().Widgets().Select(w => w.Id));
        Assert.Contains("card_update_" + second.Id, answer["divs"].ToString());
        Assert.Contains("Volume", (string)answer["divs"]["card_update_" + second.Id]);
        // At the bottom edge nothing swaps and no card is redrawn, but the main view is.
        answer = Post("action=card_down&widget_id=" + first.Id);
        // first is now last, so a second card_down swaps nothing and the only div in the answer is
        // the main view.
        Assert.Equal(new[] { "dashboard-main-html" }, ((JObject)answer["divs"]).Properties().Select(p => p.Name));

        Assert.Equal("TRUE", (string)Post("action=delete_card&widget_id=" + first.Id)["commands"]["REFRESH"]);
        Assert.Equal(new[] { second.Id }, Reloaded().Widgets().Select(w => w.Id));
    }

    [Fact]
    public void DeviceCardFeaturesAreReorderedAndShownAsSaved()
    {
        var card = Card(new DeviceWidget(Device("Root").ToString()));
        var features = new[] { Device("A"), Device("B"), Device("C") };
        foreach (var f in features)
            card.AllFeatures[f.ToString()] = new DeviceWidget.FeatureProperties { Ref = f, Order = Array.IndexOf(features, f), ShowFeature = f != features[1] };
        // Saved from the card's form before "Features" has filled its dialog, each feature stays as it was.
        user.EditMode = true;
        // The card's form as first rendered carries no show_feature boxes, so saving it leaves
        // each feature's flag as it was.
        Post(Form((string)Post("action=dashboard_main_html&dashboard=Home")["divs"]["dashboard-main-html"], "save_device_card_edits"));
        Assert.Equal(new[] { true, false, true }, card.AllFeatures.Values.Select(f => f.ShowFeature));
        // edit_device_card fills the features dialog with one box per feature, named
        // show_feature_{card}!{ref}.
        var dialog = (string)Post("action=edit_device_card&widget_id=" + card.Id)["divs"]["edit_device_dialog_features_" + card.Id];
        Assert.Contains($"show_feature_{card.Id}!{features[2]}", dialog);
        // Index 0 moved down turns A, B, C into B, A, C.
        Post($"action=move_feature_down&widget_id={card.Id}&index=0");
        // Moving the first feature up goes past the list: nothing changes.
        Post($"action=move_feature_up&widget_id={card.Id}&index=0");

        // Unlisted fields count as unticked: B becomes hidden, and ShowLocation1 becomes false
        // while show_name is true.
        var answer = Post($"action=save_device_card_edits&device_card_widget_id_{card.Id}={card.Id}&show_name_{card.Id}=on&show_feature_{card.Id}!{features[0]}=on&show_feature_{card.Id}!{features[2]}=on");
        var saved = (DeviceWidget)Reloaded().WidgetById(card.Id);
        // Order B, A, C from the earlier move; the flags that follow are false, true, true in that
        // order.
        Assert.Equal(new[] { features[1], features[0], features[2] }, saved.AllFeatures.Values.OrderBy(f => f.Order).Select(f => f.Ref));
        Assert.Equal(new[] { false, true, true }, saved.AllFeatures.Values.OrderBy(f => f.Order).Select(f => f.ShowFeature));
        Assert.True(saved.ShowName);
        Assert.False(saved.ShowLocation1);
        Assert.Contains("<h4>", (string)answer["divs"]["card_update_" + card.Id]);
    }

    [Fact]
    public void ThermostatMediaAndCameraCardEditsAreSaved()
    {
        var thermostat = Card(new ThermostatWidget(Device("Heat", (int)Enums.eCapabilities.CA_Thermostat).ToString()));
        var media = Card(new MediaWidget(Device("Radio", (int)Enums.eCapabilities.CA_Music).ToString()));
        var camera = Card(new CameraWidget("cam1"));
        var setpoint = Device("Setpoint");
        thermostat.AllFeatures[setpoint.ToString()] = new DeviceWidget.FeatureProperties { Ref = setpoint };
        var t = thermostat.Id;
        user.EditMode = true;
        // Only mode and heat controls are ticked, so the redrawn card has no title and the
        // setpoint feature is hidden.
        var card = (string)Post($"action=save_thermostat_card_edits&thermostat_card_widget_id_{t}={t}&show_mode_controls_{t}=on&show_heat_controls_{t}=on")["divs"]["card_update_" + t];
        Assert.DoesNotContain("Heat</h4>", card);
        Assert.DoesNotContain("Setpoint:", card);
        // The redrawn form offers the hidden feature's box: ticked, a Save shows it again and keeps the other flags.
        card = (string)Post(Form(card.Replace($"!{setpoint}\" ", $"!{setpoint}\" checked"), "save_thermostat_card_edits"))["divs"]["card_update_" + t];
        Assert.Contains("Setpoint: Off", card);
        Post($"action=save_media_card_edits&media_card_widget_id_{media.Id}={media.Id}&show_volume_{media.Id}=on");
        // A camera save with no boxes ticked answers with REFRESH and leaves ShowName false.
        Assert.Equal("TRUE", (string)Post($"action=save_camera_card_edits&edit_camera_card_widget_id_{camera.Id}={camera.Id}")["commands"]["REFRESH"]);

        var saved = Reloaded();
        var st = (ThermostatWidget)saved.WidgetById(t);
        // Flags not posted in the last save, such as fan mode, temperature and name, are stored as
        // false.
        Assert.Equal((true, true, false, false, false), (st.ShowModeControls, st.ShowHeatControls, st.ShowFanModeControls, st.ShowTemperature, st.ShowName));
        var sm = (MediaWidget)saved.WidgetById(media.Id);
        Assert.Equal((true, false, false), (sm.ShowVolume, sm.ShowArtwork, sm.ShowPlayerControls));
        Assert.False(saved.WidgetById(camera.Id).ShowName);
        // Recording is refused while the server keeps and uploads no recordings.
        Assert.NotNull(Post("action=record&camid=cam1")["commands"]["popwarningmessage"]);
    }

    [Fact]
    public void ControlledDevicesRedrawTheirCardsOnTheNextStatusUpdate()
    {
        var root = Device("Thermostat", (int)Enums.eCapabilities.CA_Thermostat);
        var child = Device("Setpoint");
        // The child is tied to root, so a change to the child redraws root's card.
        host.GetDeviceByRef(child).HSRelationship = Enums.eRelationship.Child;
        host.GetDeviceByRef(child).HSAssociatedDevices = new[] { root };
        var card = Card(new ThermostatWidget(root.ToString()));
        card.AllFeatures[child.ToString()] = new DeviceWidget.FeatureProperties { Ref = child };
        var elsewhere = Card(new ThermostatWidget(root.ToString()), user.AddDashboard("Other").Id);

        // control converts value with the invariant culture and sets the device to 100.
        Post($"action=control&ref={child}&value=100");
        Assert.Equal(100, host.GetDeviceByRef(child).Value);
        // The host keeps the value: restarted, it reads it back from its device store.
        var restarted = (StandInHost)Activator.CreateInstance(typeof(StandInHost), BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { null }, null);
        Assert.Equal(100, restarted.GetDeviceByRef(child).Value);
        File.Delete(Path.Combine(StandInHost.ConfigFolder, "devices.bin"));
        // With dashboard_id = Home, only the card on Home is in divs; "pre" hides the root's
        // control tooltips before the html is replaced, and "commands" sets them up again.
        var answer = Post($"action=update_status&device_count=1&dashboard_id={home.Id}");
        Assert.Equal("#controldevice_" + root, (string)answer["pre"]["hidetooltips"]);
        Assert.Equal(new[] { "card_update_" + card.Id }, ((JObject)answer["divs"]).Properties().Select(p => p.Name));
        Assert.Contains("Setpoint: On", (string)answer["divs"]["card_update_" + card.Id]);
        Assert.NotNull(answer["commands"]["inittooltips"]);

        // The queue is drained: nothing to redraw and no refresh. An unknown session is told to refresh.
        answer = Post($"action=update_status&device_count=1&dashboard_id={home.Id}");
        Assert.Empty(answer["divs"]);
        Assert.Empty(answer["commands"]);
        // A session the host does not know is told to refresh.
        Assert.NotNull(Post($"action=update_status&device_count=1&dashboard_id={home.Id}", "unknown")["commands"]["REFRESH"]);
    }

    [Fact]
    public void PollDbStartsThePollThreadAndPollBackDbEndsIt()
    {
        var lamp = Device("Lamp");
        Card(new DeviceWidget(lamp.ToString()));
        // polldb sends the browser to /poll.html and starts pollth on this page object.
        Assert.Equal("/poll.html", (string)Post("action=polldb&dashboard_name=Home")["commands"]["newpage"]);
        // The field is read through reflection so the test can join the thread later.
        var pollth = (Thread)typeof(SyvoNia.Web_UI_BootstrapDefault).GetField("pollth", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(Global_Vars.gWebServer.DashboardPage);
        var queue = Global_UtilsHS4.functions.SessionsList[session].ChangeQueue;
        // The poll thread calls DeviceChanged for every card's device about every 5 s, which puts
        // the lamp's ref in this session's queue.
        Assert.True(SpinWait.SpinUntil(() => queue.Contains(lamp), 3000));

        Assert.Equal("/dashboard.html?dashboard=Home", (string)Post("action=pollbackdb&dashboard_name=Home")["commands"]["newpage"]);
        // pollbackdb must stop the thread within 3 s, or Join returns false.
        Assert.True(pollth.Join(3000));
    }
}

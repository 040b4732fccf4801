/*
 * Tests that WidgetFile keeps widgets of every kind across a JSON round trip and repairs what it
 * loads. Widgets whose dashboard is missing are expected to move to a dashboard named Recovered.
 * In both tests GetWidgets is called before GetDashboards, and Recovered is expected in the
 * dashboard list that follows.
 */
using System.Collections.Generic;
using System.Linq;
using HomeSeerMobile.Model.Dashboards;
using HomeSeerMobile.Model.Dashboards.Widgets;
using Newtonsoft.Json;
using Xunit;

public class WidgetFileTests
{
    /// <summary>
    /// Serializes and reads back with default settings, so the round trip depends only on the
    /// types' own attributes and constructors.
    /// </summary>
    static WidgetFile RoundTrip(WidgetFile file) => JsonConvert.DeserializeObject<WidgetFile>(JsonConvert.SerializeObject(file));

    [Fact]
    public void RoundTripKeepsWidgetsAndRecoversOrphansOntoANewDashboard()
    {
        var home = new Dashboard("Home") { Index = 0 };
        var device = new DeviceWidget("12") { DashboardId = home.Id, Name = "Lamp" };
        device.HideFeature("13");
        var thermostat = new ThermostatWidget("20") { DashboardId = home.Id, ShowModeControls = false, ShowTemperature = false };
        // This DashboardId names no dashboard in the file, which makes the widget the orphan the
        // test expects to be recovered.
        var orphan = new MediaWidget("30") { DashboardId = "deleted", ShowVolume = false, ShowDuration = false };
        var camera = new CameraWidget("cam1") { DashboardId = home.Id, ShowTimestamp = true };

        var file = RoundTrip(new WidgetFile(new List<Widget> { device, thermostat, orphan, camera }, new List<Dashboard> { home }));
        var widgets = file.GetWidgets();
        var dashboards = file.GetDashboards();

        Assert.Equal(new[] { "Home", "Recovered" }, dashboards.Select(d => d.Name));
        Assert.All(dashboards, d => Assert.Equal(200, d.NumRows));
        var d = widgets.OfType<DeviceWidget>().Single(w => !(w is ThermostatWidget));
        // Assert.Equal uses the widget's Equals override, so this checks Id, name, type,
        // dashboard, grid place and size rather than whether it is the same object.
        Assert.Equal(device, d);
        Assert.Contains("\"HiddenFeatures\":[\"13\"]", JsonConvert.SerializeObject(d));
        var t = widgets.OfType<ThermostatWidget>().Single();
        Assert.False(t.ShowModeControls);
        Assert.False(t.ShowTemperature);
        Assert.True(widgets.OfType<CameraWidget>().Single().ShowTimestamp);
        var recovered = widgets.OfType<MediaWidget>().Single();
        Assert.Equal(dashboards[1].Id, recovered.DashboardId);
        Assert.Equal(orphan.Id, recovered.Id);
        Assert.False(recovered.ShowVolume);
        Assert.False(recovered.ShowDuration);
    }

    [Fact]
    public void WithNoDashboardsMyHomeComesFirstAndThermostatTypedDeviceWidgetsBecomeThermostats()
    {
        // The JSON holds a device widget with Type 1, which is Thermostat in EWidgetType, and no
        // DashboardId, plus a dashboard with only a name; that dashboard is expected to stay
        // first, ahead of Recovered.
        var json = "{\"DeviceWidgets\":[{\"DeviceRef\":\"5\",\"Type\":1,\"Row\":3}],\"Dashboards\":[{\"Name\":\"Attic\"}]}";
        var file = JsonConvert.DeserializeObject<WidgetFile>(json);
        var widgets = file.GetWidgets();
        var dashboards = file.GetDashboards();

        Assert.Equal(new[] { "Attic", "Recovered" }, dashboards.Select(d => d.Name));
        var t = Assert.IsType<ThermostatWidget>(widgets.Single());
        Assert.Equal("5", t.DeviceRef);
        Assert.Equal(3, t.Row);
        Assert.Equal(dashboards[1].Id, t.DashboardId);

        // A file with a widget but no dashboards is expected to gain My Home first, then Recovered
        // for the widget.
        var empty = JsonConvert.DeserializeObject<WidgetFile>("{\"CameraWidgets\":[{\"CameraId\":\"c\"}]}");
        empty.GetWidgets();
        Assert.Equal(new[] { "My Home", "Recovered" }, empty.GetDashboards().Select(d => d.Name));
    }
}

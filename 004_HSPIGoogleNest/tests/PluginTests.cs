using System.Threading;
using Xunit;

namespace HSPI_GoogleNest.Tests
{
    public class PluginTests
    {
        [Fact]
        public void AuthorizeExchangesTheCodeSavesTheTokenAndTurnsStatusOk()
        {
            using (var run = new PluginRun())
            {
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.Contains("<span id=\"status\">false</span>", run.Send("page authorize.html"));
                Assert.Contains("popwarningmessage", run.Authorize("4/wrong"));
                Assert.DoesNotContain("refresh_token", run.Ini);

                Assert.Contains("Authorized", run.Authorize());
                Assert.StartsWith("Ok", run.Send("status"));
                Assert.Contains("<span id=\"status\">true</span>", run.Send("page authorize.html"));
                Assert.Matches("refresh_token=1//[0-9a-f]{32}", run.Ini);
                Assert.Contains("Hallway", run.Send("devices"));
            }
        }

        [Fact]
        public void PollingMakesFeaturesByTheModesInCelsiusWithStructureNames()
        {
            using (var run = new PluginRun(fahrenheit: false))
            {
                run.Authorize();
                var devices = run.Send("devices");
                Assert.Matches(@"\d+ Hallway\s+\d+ Connection Status = 1 .*\s+\d+ Ambient Temperature = 20\.5 .*\s+\d+ Target Temperature Low = 20 .*\s+\d+ Target Temperature High = 25 .*\s+"
                    + @"\d+ HVAC Mode = 1 .*\s+\d+ HVAC Status = 0 .*\s+\d+ Fan = 0 .*\s+\d+ Humidity = 41 .*\s+\d+ Eco Mode = 0 ", devices);
                // heat-only: one setpoint, no eco
                Assert.Matches(@"\d+ Cabin\s+\d+ Connection Status = 0 .*\s+\d+ Ambient Temperature = 12 .*\s+\d+ Target Temperature = 10 .*\s+\d+ HVAC Mode = 0 .*\s+\d+ HVAC Status = 0 .*\s+\d+ Fan = 0 .*\s+\d+ Humidity = 0 .*\s+\d+ Front Door\s+\d+ Connection Status = 0 \S+\s*$", devices);
                Assert.Contains("for Lake House Hallway Hallway", run.Output);
            }
        }

        [Fact]
        public void ControlSendsTheCommandsInFahrenheitAndPollsFastAfterward()
        {
            using (var run = new PluginRun())
            {
                run.Authorize();
                Assert.Contains("Ambient Temperature = 68.9 ", run.Send("devices"));
                run.Send("set " + run.Ref("Hallway", "Target Temperature Low") + " 1001");
                Assert.Equal("20.56", run.WaitForTrait("hallway-1", "ThermostatTemperatureSetpoint", "heatCelsius", "20.56"));
                // a second setpoint within 2 s is dropped
                run.Send("set " + run.Ref("Hallway", "Target Temperature Low") + " 75");
                Thread.Sleep(500);
                Assert.Equal(20.56, (double)run.Cloud.Trait("hallway-1", "ThermostatTemperatureSetpoint")["heatCelsius"]);
                // the HVAC status the cloud works out comes back with the fast polls
                run.Cloud.SetTrait("hallway-1", "Temperature", "ambientTemperatureCelsius", 18);
                Assert.True(run.WaitFor("devices", @"Ambient Temperature = 64\.4 [\s\S]*Target Temperature Low = 69 [\s\S]*HVAC Status = 1 ").Success);

                run.Send("set " + run.Ref("Hallway", "HVAC Mode") + " 3");
                Assert.Equal("HEATCOOL", run.WaitForTrait("hallway-1", "ThermostatMode", "mode", "HEATCOOL"));
                Thread.Sleep(2000);
                run.Send("set " + run.Ref("Hallway", "Target Temperature High") + " 80");
                Assert.Equal("26.67", run.WaitForTrait("hallway-1", "ThermostatTemperatureSetpoint", "coolCelsius", "26.67"));
                Assert.Equal(20.56, (double)run.Cloud.Trait("hallway-1", "ThermostatTemperatureSetpoint")["heatCelsius"]);

                run.Send("set " + run.Ref("Hallway", "Fan") + " 1");
                Assert.Equal("ON", run.WaitForTrait("hallway-1", "Fan", "timerMode", "ON"));
                run.Send("set " + run.Ref("Hallway", "Eco Mode") + " 1");
                Assert.Equal("MANUAL_ECO", run.WaitForTrait("hallway-1", "ThermostatEco", "mode", "MANUAL_ECO"));
                // in eco mode the setpoints shown are the eco ones
                Assert.True(run.WaitFor("devices", @"Target Temperature Low = 59 [\s\S]*Target Temperature High = 82\.4 [\s\S]*Eco Mode = 1 ").Success);
            }
        }

        [Fact]
        public void SetpointsFollowTheThermostatMode()
        {
            using (var run = new PluginRun(fahrenheit: false))
            {
                run.Authorize();
                // heat mode: the high setpoint is refused, off mode: any setpoint
                run.Send("set " + run.Ref("Hallway", "Target Temperature High") + " 24");
                run.Send("set " + run.Ref("Cabin", "Target Temperature") + " 15");
                Thread.Sleep(2500);
                // auto mode: a high setpoint below the low one is refused
                run.Send("set " + run.Ref("Hallway", "HVAC Mode") + " 3");
                run.WaitForTrait("hallway-1", "ThermostatMode", "mode", "HEATCOOL");
                run.Send("set " + run.Ref("Hallway", "Target Temperature High") + " 18");
                Thread.Sleep(1000);
                Assert.Equal(new[] { "hallway-1 sdm.devices.commands.ThermostatMode.SetMode {\"mode\":\"HEATCOOL\"}" }, run.Cloud.Commands);
                Assert.Contains("Cannot set Target Temperature High while thermostat is in Heat mode", run.Output);
                Assert.Contains("Cannot set Target Temperature while thermostat is in Off mode", run.Output);
                Assert.Contains("Target Temperature High must be greater than Target Temperature Low", run.Output);
            }
        }

        [Fact]
        public void SettingsPageSavesThePollIntervalAndLogging()
        {
            using (var run = new PluginRun())
            {
                Assert.Contains("settings-general.pollinterval", run.Send("settings"));
                run.Send("setting settings-general.pollinterval 15");
                run.Send("setting settings-general.pollinterval -1");
                run.Send("setting settings-logging.loglevel Debug");
                run.Send("setting settings-logging.maxarchivefiles 40");
                Assert.Contains("poll_interval=15", run.Ini);
                Assert.Contains("loglevel=Debug", run.Ini);
                Assert.DoesNotContain("maxarchivefiles", run.Ini);
                Assert.Contains("Cannot set polling interval to -1 minutes", run.Output);
            }
        }

        [Fact]
        public void RevokedTokenIsClearedAndTheDevicesDeleted()
        {
            using (var run = new PluginRun())
            {
                run.Authorize();
                run.Cloud.Revoke();
                run.Send("set " + run.Ref("Hallway", "HVAC Mode") + " 2");
                Assert.True(run.WaitFor("devices", "no devices").Success);
                Assert.Contains("authorize.html", run.Send("status"));
                Assert.DoesNotContain("refresh_token", run.Ini);
            }
        }
    }
}

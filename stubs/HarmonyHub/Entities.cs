// Stand-in for the HarmonyHub library's answer types (HarmonyHub.Entities.Response).
using System.Collections.Generic;

namespace HarmonyHub.Entities.Response
{
    /// <summary>The hub's activities and devices.</summary>
    public class Config
    {
        public List<Activity> Activities { get; set; } = new List<Activity>();
        public List<Device> Devices { get; set; } = new List<Device>();
    }

    public class Activity
    {
        public string Id { get; set; }
        public string Label { get; set; }
        public string BaseImageUri { get; set; }
        public string SuggestedDisplay { get; set; }
    }

    public class Device
    {
        public string Id { get; set; }
        public string Label { get; set; }
        public List<ControlGroup> ControlGroups { get; set; } = new List<ControlGroup>();
    }

    public class ControlGroup
    {
        public List<Function> Functions { get; set; } = new List<Function>();
    }

    /// <summary>A command of a device; Action is what the hub sends out for it.</summary>
    public class Function
    {
        public string Label { get; set; }
        public string Action { get; set; }
    }

    /// <summary>The hub's state; SleepTimerId is -1 while no sleep timer runs.</summary>
    public class StateDigest
    {
        public int SleepTimerId { get; set; } = -1;
    }

    /// <summary>Seconds left on a sleep timer.</summary>
    public class SleepTimer
    {
        public int Interval { get; set; }
    }
}

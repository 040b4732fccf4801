// Stand-in additions for part 002 (the server's dashboard page): the page builder's commands
// run before the div updates, and the server's own view of a device's relationship, associates and type.
using System.Collections.Specialized;
using HomeSeerAPI;

namespace HomeSeerAPI
{
    public static partial class Enums
    {
        public enum eRelationship { Not_Set, Indeterminate, Parent_Root, Standalone, Child }
    }
}

namespace Scheduler.Classes
{
    public partial class DeviceClass
    {
        public Enums.eRelationship HSRelationship;
        public int[] HSAssociatedDevices = new int[0];
        public DeviceTypeInfo_m.DeviceTypeInfo HSDeviceType => DeviceType_Set[null];
    }
}

namespace Scheduler.PageBuilderAndMenu
{
    public partial class clsPageBuilder
    {
        /// <summary>Commands for the browser to run before the parts of the page are replaced.</summary>
        public NameValueCollection pageCommandsPre = new NameValueCollection();
    }
}

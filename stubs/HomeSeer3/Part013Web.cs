// Stand-in for the HS3 SDK: additions that part 013's web pages use.
namespace Scheduler
{
    public partial class clsJQuery
    {
        /// <summary>The heading of a sliding tab, as shown when it is open and when it is closed.</summary>
        public partial class TabName
        {
            public string Selected = "", Unselected = "";
        }
    }
}

/*
 * Immutable pairing of an event's name and numeric id, both set by the constructor.
 */
namespace HomeSeerMobile.Model.Events
{
    public class HsEvent
    {
        public int Id { get; }
        public string Name { get; }

        public HsEvent(string name, int id)
        {
            Name = name;
            Id = id;
        }
    }
}

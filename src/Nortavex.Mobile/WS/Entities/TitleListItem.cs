namespace Nortavex.WS.Entities
{
    /// <summary>
    /// A reference to another record: its id, its name and a second name (number, full name...).
    /// </summary>
    public class TitleListItem
    {
        public long id;
        public string name;
        public string subName;
        public long modified;

        public TitleListItem()
        {
        }

        public TitleListItem(long id) : this(id, null, null)
        {
        }

        public TitleListItem(long id, string name) : this(id, name, null)
        {
        }

        public TitleListItem(long id, string name, string subName)
        {
            this.id = id;
            this.name = name;
            this.subName = subName;
        }
    }
}

// Stand-in for the search.ch phone directory (no such service can be had here): one entry of the
// directory the stand-in keeps.
namespace SearchChStandIn
{
  public class DirectoryEntry
  {
    public string Name;
    public string FirstName;
    public string Street;
    public string StreetNo;
    public string Zip;
    public string City;
    public string Phone;
    public string Fax;
    public string Mobile;
    public string Email;
    public string Website;
  }
}

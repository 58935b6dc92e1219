/*
 * Checks that account entry setters trim text and turn blank values into empty strings. Also
 * checks that a search result entry names each child element by its type attribute when it has
 * one, and otherwise by its local name.
 */
using System.Xml.Linq;
using Xunit;

namespace Nortavex.Accounts.Search.Tests
{
  public class AccountEntryTests
  {
    [Fact]
    public void IsSearchFieldsEmpty_LooksOnlyAtTheSearchableFields()
    {
      // The only searchable field set here is the blank last name, so the entry still counts as
      // empty even though other fields are filled.
      var account = new AccountEntry { HouseNumber = "5", Email = "a@b.ch", Homepage = "x", Phone1 = "1", LastName = "  " };
      Assert.Equal(string.Empty, account.LastName);
      Assert.True(account.IsSearchFieldsEmpty());

      account.Phone = " 044 ";
      Assert.Equal("044", account.Phone);
      Assert.False(account.IsSearchFieldsEmpty());
    }

    [Fact]
    public void SearchChEntry_NamesFieldsByTypeAttributeOrLocalName()
    {
      XNamespace tel = "urn:tel";
      var element = new XElement("entry",
        new XElement(tel + "name", " Beispiel AG "),
        new XElement(tel + "zip", "8002"),
        new XElement(tel + "extra", new XAttribute("type", "FAX"), "+41442001001"),
        new XElement(tel + "extra", new XAttribute("type", "Email"), "info@beispiel.example"),
        new XElement("title", new XAttribute("type", "text"), "Beispiel AG"),
        new XElement(tel + "occupation", "Handel"));

      var entry = new SearchChEntry(element);

      Assert.Equal("Beispiel AG", entry.LastName);
      Assert.Equal("8002", entry.PostalCode);
      // The upper-case FAX type comes back as Fax.
      Assert.Equal("Fax", entry.Phone1Type);
      Assert.Equal("+41442001001", entry.Phone1);
      Assert.Equal("info@beispiel.example", entry.Email);
      Assert.Null(entry.FirstName);
      Assert.Null(entry.Phone2);
    }
  }
}

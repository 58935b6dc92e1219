using System;
using System.Xml.Linq;
using System.Globalization;

namespace Nortavex.Accounts.Search
{
  /// <summary>
  /// Builds an entry from one result element by mapping each child element onto a property; a null
  /// element leaves every field unset.
  /// </summary>
  public class SearchChEntry: AccountEntry
  {

    public SearchChEntry(XElement searchEntry)
    {
      if (searchEntry == null) { return; }

      var fields = searchEntry.Elements();
      foreach (XElement field in fields)
      {
        this.SetField(field);
      }//foreach
    }//constructor


    private void SetField(XElement field)
    {
      if (field == null) { return; }

      // Elements carrying a "type" attribute are named by that attribute, all others by their
      // local element name.
      string FieldName = string.Empty;
      if (field.HasAttributes && (field.Attribute("type") != null))
      {
        FieldName = field.Attribute("type").Value.ToLower(CultureInfo.InvariantCulture);
        // IndexOf must be greater than zero, so a type value that begins with "fax", "mobile" or
        // "email" keeps its full text and matches no case below.
        if (FieldName.IndexOf("fax") > 0) { FieldName = "fax"; }
        else if (FieldName.IndexOf("mobile") > 0) { FieldName = "mobile"; }
        else if (FieldName.IndexOf("email") > 0) { FieldName = "email"; }
      }
      else
      {
        // Strips the "{namespace}" prefix from the expanded name, leaving the local name, e.g.
        // "{ns}city" becomes "city".
        FieldName = field.Name.ToString().Replace("{" + field.Name.Namespace.ToString() + "}", "").ToLower(CultureInfo.InvariantCulture);
      }//if

      if (!string.IsNullOrEmpty(FieldName)) { this.SetFieldByName(FieldName, field.Value); }
    }//SetField

    /// <summary>
    /// Unknown field names are ignored; a repeated field overwrites the earlier value.
    /// </summary>
    private void SetFieldByName(string field, string value)
    {
      switch (field)
      {
        case "name": this.LastName = CheckValue(value); break;
        case "firstname": this.FirstName = CheckValue(value); break;
        case "street": this.Street = CheckValue(value); break;
        case "streetno": this.HouseNumber = CheckValue(value); break;
        case "zip": this.PostalCode = CheckValue(value); break;
        case "city": this.City = CheckValue(value); break;
        case "phone": this.Phone = CheckValue(value); break; 
        // Fax always goes into the first extra phone slot and mobile into the second, each with a
        // fixed type label.
        case "fax": 
          this.Phone1Type = "Fax";
          this.Phone1 = CheckValue(value);
          break;
        case "mobile":
          this.Phone2Type = "Mobile";
          this.Phone2 = CheckValue(value);
          break;
        case "email": this.Email = CheckValue(value); break;
        case "website": this.Homepage = CheckValue(value); break;
        
        default:
          break;
      }
    }
  }//SearchChEntry class
}//Nortavex.Accounts.Search

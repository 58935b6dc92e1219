/*
 * Holds one person's name, address, phone, email and homepage as strings. Every property setter
 * passes its value through CheckValue, so text stored through a property has no leading or
 * trailing whitespace and is never null. IsSearchFieldsEmpty reports whether the entry has any
 * search criteria. Subclasses can write the protected fields directly, which skips this
 * normalization, and each getter returns null until its field is assigned.
 */
using System;

namespace Nortavex.Accounts.Search
{
  public class AccountEntry
  {

    protected string m_LastName;
    protected string m_FirstName;
    protected string m_PostalCode;
    protected string m_City;
    protected string m_Street;
    protected string m_HouseNumber;
    protected string m_Phone;
    protected string m_Phone1Type;
    protected string m_Phone1;
    protected string m_Phone2Type;
    protected string m_Phone2;
    protected string m_Email;
    protected string m_Homepage;


    public string LastName
    {
      get { return m_LastName; }
      set { m_LastName = CheckValue(value); }
    }

    public string FirstName
    {
      get { return m_FirstName; }
      set { m_FirstName = CheckValue(value); }
    }

    public string PostalCode
    {
      get { return m_PostalCode; }
      set { m_PostalCode = CheckValue(value); }
    }

    public string City
    {
      get { return m_City; }
      set { m_City = CheckValue(value); }
    }

    public string Street
    {
      get { return m_Street; }
      set { m_Street = CheckValue(value); }
    }

    public string HouseNumber
    {
      get { return m_HouseNumber; }
      set { m_HouseNumber = CheckValue(value); }
    }

    public string Phone
    {
      get { return m_Phone; }
      set { m_Phone = CheckValue(value); }
    }

    public string Phone1Type
    {
      get { return m_Phone1Type; }
      set { m_Phone1Type = CheckValue(value); }
    }

    public string Phone1
    {
      get { return m_Phone1; }
      set { m_Phone1 = CheckValue(value); }
    }

    public string Phone2Type
    {
      get { return m_Phone2Type; }
      set { m_Phone2Type = CheckValue(value); }
    }

    public string Phone2
    {
      get { return m_Phone2; }
      set { m_Phone2 = CheckValue(value); }
    }

    public string Email
    {
      get { return m_Email; }
      set { m_Email = CheckValue(value); }
    }

    public string Homepage
    {
      get { return m_Homepage; }
      set { m_Homepage = CheckValue(value); }
    }


    protected string CheckValue(string value)
    {
      // A null or empty value becomes string.Empty and any other value is trimmed, so "  Zurich "
      // becomes "Zurich" and "   " becomes "".
      return string.IsNullOrEmpty(value) ? string.Empty : value.Trim();
    }


    public bool IsSearchFieldsEmpty()
    {
      // Only six fields are checked, so an entry holding just an email, homepage, house number or
      // Phone1/Phone2 still counts as empty; IsNullOrEmpty is enough because the setters have
      // already trimmed whitespace-only input to "".
      if (string.IsNullOrEmpty(m_LastName) &&
          string.IsNullOrEmpty(m_FirstName) &&
          string.IsNullOrEmpty(m_PostalCode) &&
          string.IsNullOrEmpty(m_City) &&
          string.IsNullOrEmpty(m_Street) &&
          string.IsNullOrEmpty(m_Phone)
          )
      {
        return true;
      }//if

      return false;
    }

  }//AccountEntry class
}//Nortavex.Accounts.Search namespace

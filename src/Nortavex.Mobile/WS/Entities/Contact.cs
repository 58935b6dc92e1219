/*
 * Web-service data shape of a contact person with public fields only. The company address, country
 * and picture are references as TitleListItem rather than embedded objects.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class Contact
    {
        public long id;
        public string firstName;
        public string lastName;
        public TitleListItem address;
        public string phone;
        public string mobilePhone;
        public string fax;
        public string email;
        public string street;
        public string zip;
        public string city;
        public TitleListItem country;
        public string remarks;
        public long modified;
        public string title;
        public string salutation;
        /// <summary>
        /// Nullable, so an unknown birthday stays null rather than taking a default date.
        /// </summary>
        public DateTime? birthday;
        public string web;
        public string department;
        public string jobFunction;
        public TitleListItem picture;
    }
}

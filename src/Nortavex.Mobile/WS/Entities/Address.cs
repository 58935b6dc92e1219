namespace Nortavex.WS.Entities
{
    /// <summary>
    /// The country and status ids are kept apart from the referenced items, so an id can be sent
    /// without its name.
    /// </summary>
    public class Address
    {
        public long id;
        public string name;
        public string phone;
        public string fax;
        public string email;
        public string web;
        public string street;
        public string line1;
        public string line2;
        public string zip;
        public string city;
        public long CountryId { get; set; }
        public TitleListItem country;
        public long CustomerStatusId { get; set; }
        public TitleListItem customerStatus;
        public long SupplierStatusId { get; set; }
        public TitleListItem supplierStatus;
        public string remarks;
        public long modified;
    }
}

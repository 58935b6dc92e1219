namespace Nortavex.Business.Common
{
    /// <summary>
    /// Represents a person to whom you are trying to send a postal mail.
    /// </summary>
    public class PostalRecipient
    {
        /// <summary>
        /// Every setter trims and keeps null as null, so stored values never carry outer
        /// whitespace.
        /// </summary>
        private string company;
        private string title;
        private string salutation;
        private string firstName;
        private string lastName;
        private string middleName;
        private string addressLine1;
        private string addressLine2;

        public PostalRecipient()
        {
        }

        /// <summary>
        /// Copies through the getters; the values are already trimmed, so no extra trimming
        /// happens.
        /// </summary>
        public PostalRecipient(PostalRecipient postalRecipient)
        {
            this.company = postalRecipient.Company;
            this.title = postalRecipient.Title;
            this.salutation = postalRecipient.Salutation;
            this.firstName = postalRecipient.FirstName;
            this.lastName = postalRecipient.LastName;
            this.middleName = postalRecipient.MiddleName;
            this.addressLine1 = postalRecipient.AddressLine1;
            this.addressLine2 = postalRecipient.AddressLine2;
        }

        /// <summary>
        /// The name of the company to whom you are trying to send a mail.
        /// </summary>
        public string Company
        {
            get => this.company;
            set => this.company = value?.Trim();
        }

        /// <summary>
        /// Persons's title.
        /// </summary>
        public string Title
        {
            get => this.title;
            set => this.title = value?.Trim();
        }

        /// <summary>
        /// Persons's salutation.
        /// </summary>
        public string Salutation
        {
            get => this.salutation;
            set => this.salutation = value?.Trim();
        }

        /// <summary>
        /// Persons's first name.
        /// </summary>
        public string FirstName
        {
            get => this.firstName;
            set => this.firstName = value?.Trim();
        }

        /// <summary>
        /// Persons's second name.
        /// </summary>
        public string LastName
        {
            get => this.lastName;
            set => this.lastName = value?.Trim();
        }

        /// <summary>
        /// Persons's third name.
        /// </summary>
        public string MiddleName
        {
            get => this.middleName;
            set => this.middleName = value?.Trim();
        }

        /// <summary>
        /// The first line of the person's address.
        /// </summary>
        public string AddressLine1
        {
            get => this.addressLine1;
            set => this.addressLine1 = value?.Trim();
        }

        /// <summary>
        /// The second line of the person's address.
        /// </summary>
        public string AddressLine2
        {
            get => this.addressLine2;
            set => this.addressLine2 = value?.Trim();
        }

        /// <summary>
        /// Null parts become empty, leaving extra spaces; first and last name are joined by two
        /// spaces.
        /// </summary>
        public override string ToString()
        {
            return Company + " " + Salutation + " " + Title + " " + FirstName + "  " + LastName;
        }
    }
}

/*
 * Adds a phone number, a company name and a contact name to a desk item for call entries.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer {
    public class MyCallsItemInfo : MyDeskItemInfo {
        public string PhoneNumber {
            get;
            set;
        }
        public string CompanyName {
            get;
            set;
        }

        public string ContactFLName
        {
            get;
            set;
        }

    }
}

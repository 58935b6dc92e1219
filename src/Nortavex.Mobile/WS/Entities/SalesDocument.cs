/*
 * Holds one sales document's data in public fields. date and yourDate are nullable, so a missing
 * date stays null, and the amount before tax and the total amount are decimals.
 */
using System;

namespace Nortavex.WS.Entities
{
    public class SalesDocument
    {
        public long id;
        public long modified;
        public long number;
        public DateTime? date;
        public string subject;
        public TitleListItem address;
        public TitleListItem project;
        public TitleListItem employee;
        public TitleListItem editStatus;
        public string yourReference;
        public DateTime? yourDate;
        public decimal amountBeforeTax;
        public decimal amountTotal;
    }
}

/*
 * Adds a read-only text property that shows the parent's booking limitation period as a date range
 * formatted as yyyy.MM.dd - yyyy.MM.dd.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Business.Finance.PostingPeriod
{
    public class PostingPeriodPermissionUser : BusinessSuiteBase
    {
        private const string BookingLimitationFieldName = "Runtime_BookingLimitationUser_BookingLimitation";

        protected override void OnCreate()
        {
            base.OnCreate();

            Properties.Add(BookingLimitationFieldName,
                BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal);

            // Both date properties must exist on the parent. If either is missing, the field gets
            // no value but is still made read-only.
            if (Parent != null && Parent.Properties.Exists("BookingLimitation_From_Date") && Parent.Properties.Exists("BookingLimitation_To_Date"))
            {
                Properties[BookingLimitationFieldName].Value = string.Format("{0:yyyy.MM.dd} - {1:yyyy.MM.dd}",
                      Parent.Properties["BookingLimitation_From_Date"].ValueAsDateTime,
                      Parent.Properties["BookingLimitation_To_Date"].ValueAsDateTime);

            }

            Properties[BookingLimitationFieldName].ReadOnly = true;
        }
    }
}

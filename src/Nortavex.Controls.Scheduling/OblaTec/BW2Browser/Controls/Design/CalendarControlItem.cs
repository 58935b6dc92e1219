/*
 * Adds a boolean ShowDateNavigator property to the calendar control's design item when OnCreate
 * runs, with a strict list and normal content type.
 */
namespace OblaTec.BW2Browser.Controls.Design
{
    public class CalendarControlItem : EditControlItem
    {
        public const string SHOW_DATE_NAVIGATOR_PROPERTY_NAME = "ShowDateNavigator";

        protected override void OnCreate()
        {
            Properties.Add(
                SHOW_DATE_NAVIGATOR_PROPERTY_NAME,
                BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean,
                ListStrict: true,
                Infos.PropertyInfo.ContentType.ctNormal, 0);
        }
    }
}

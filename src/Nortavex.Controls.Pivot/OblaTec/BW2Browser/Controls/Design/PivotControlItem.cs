/*
 * Registers two list-strict properties when the design item is created: a string holding the
 * pivot's XML settings and a boolean that tells whether the container has tabs.
 */
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using OblaTec.BW2Browser.Infos;

namespace OblaTec.BW2Browser.Controls.Design {
	public class PivotControlItem : EditControlItem {
		public const string PIVOT_XML_SETTINGS_PROPERTY_NAME = "PivotXmlSettings";
		public const string CONTAINER_HAS_TABS_PROPERTY_NAME = "ContainerHasTabs";

		protected override void OnCreate() {
			// MaxLength 0 sets no length limit.
			Properties.Add(PIVOT_XML_SETTINGS_PROPERTY_NAME, BusinessPropertyDataTypeEnum.tString, ListStrict: true, ContentType: PropertyInfo.ContentType.ctNormal, MaxLength: 0);
			Properties.Add(CONTAINER_HAS_TABS_PROPERTY_NAME, BusinessPropertyDataTypeEnum.tBoolean, ListStrict: true, ContentType: PropertyInfo.ContentType.ctNormal, MaxLength: 0);
		}
	}
}

/*
 * Defines the wizard's one filter, Runtime_Range, an integer that must be picked from a strict
 * list of four distances, each keyed by its kilometre count.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.CRM.Accounts
{
	public class AreaSearchWizard : BusinessSuiteBase
	{
		protected override void OnCreate()
		{
			// Search radius in kilometres.
			var businessProperty = Properties.Add(@"Runtime_Range", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);

			var listItems = new ListItems(true);

			// Each key is the stored integer, so picking CloserThan5km sets Runtime_Range to 5.
			listItems.Add(1, ("CloserThan1km"));
			listItems.Add(5, ("CloserThan5km"));
			listItems.Add(10, ("CloserThan10km"));
			listItems.Add(20, ("CloserThan20km"));

			businessProperty.ListItems = listItems;
			// Strict list: only the four listed distances, 1, 5, 10 and 20, can be chosen.
			businessProperty.ListStrict = true;
		}
	}
}

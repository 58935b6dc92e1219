/*
 * Declares a selection over the grid TGCandidateAccounts that keys its items by the SQL field
 * Account_ID. When created, it runs the base setup and then registers six account properties
 * covering last name, address line, postal code, street, house number and city.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.CRM.Accounts
{
	public class AccountSelection : ItemSelection
	{
		protected override string GridName => "TGCandidateAccounts";
		protected override string SqlFieldName => "Account_ID";

		protected override void OnCreate()
		{
			base.OnCreate();

			// The six properties are registered with the same string type and flags and differ
			// only in name. Most use the Runtime_ prefix; Account_AddressLine1 does not.
			Properties.Add("Runtime_Account_LastName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Account_AddressLine1", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_Account_PostalCode", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_Account_Street", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_Account_HouseNumber", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add("Runtime_Account_City", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
		}
	}
}

/*
 * Declares a selection over the grid TGCandidateAccountContacts that keys its items by
 * AccountContact_ID. When created, it runs the base setup and then adds three contact properties:
 * the owning account ID and the contact's last and first names.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.CRM.Accounts
{
	public class ContactSelection : ItemSelection
	{
		protected override string GridName => @"TGCandidateAccountContacts";
		protected override string SqlFieldName => @"AccountContact_ID";

		protected override void OnCreate()
		{
			base.OnCreate();

			// The account link is typed tID, while the two name properties are strings.
			Properties.Add(@"Runtime_AccountContact_Account_ID", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(@"Runtime_AccountContact_LastName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
			Properties.Add(@"Runtime_AccountContact_FirstName", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0);
		}
	}
}

/*
 * Starts a client portal with ClientStart over item and account columns, and defines the account
 * object with a required last name. It answers the queries for account 7 with canned rows. The
 * previewer gets a RealProxy that serves IPreviewDataProvider. The test saves a model that clears
 * the company name and checks that the save fails and the model stays marked as changed. The
 * application's start item is cleared first and restored in finally.
 */
using System;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using Nortavex.Business.Preview.CRM;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Controls.Preview.Account;
using Nortavex.ObjectModel;
using Nortavex.Previews;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The editable account panel of a preview, which writes the user's edits back to the account.
    /// </summary>
    public class EditableAccountPreviewerTests
    {
        /// <summary>
        /// One list of account fields, given to both the column list of ClientStart and the
        /// business object definition, so the two stay in step.
        /// </summary>
        private static readonly string[] AccountFields = { "Account_LastName", "Account_AddressLine1", "Account_AddressLine2", "Account_Street", "Account_POBox",
            "Account_PostalCode", "Account_City", "Account_Country_Dimension_ID", "Account_Latitude", "Account_Longitude", "Account_Phone1", "Account_Fax1", "Account_Email1",
            "Account_Website1", "Account_Sales_Status_Dimension_ID", "Account_Purchase_Status_Dimension_ID", "Account_Phone2", "Account_Phone3", "Account_Phone4",
            "Account_Email2", "Account_Email3", "Account_Email4", "Account_Language_Dimension_ID", "Account_Sales_Personnel_ID", "Account_Support_Personnel_ID",
            "Account_Purchase_Personnel_ID", "Account_Purchase_Support_Personnel_ID", "Account_Parent_Account_ID", "Account_Territory_Dimension_ID", "Account_Type_Dimension_ID",
            "Account_Sales_DiscountGroup_Dimension_ID", "Account_FirstContact_Dimension_ID", "Account_Remarks" };

        /// <summary>The preview's data provider as SaveItem reads it: the portal, with the preview open (no other member is supported).</summary>
        private sealed class OpenPreview : RealProxy
        {
            private readonly Portal portal;

            /// <summary>
            /// The proxy presents itself as IPreviewDataProvider, so its transparent proxy can be
            /// cast to that interface.
            /// </summary>
            public OpenPreview(Portal portal) : base(typeof(IPreviewDataProvider))
            {
                this.portal = portal;
            }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                // get_Portal and get_IsClosed are the compiled names of the two property getters.
                // Any other member throws NotSupportedException naming the method. The cast to
                // object gives both branches of the conditional a common type.
                object result = call.MethodName == "get_Portal" ? portal : call.MethodName == "get_IsClosed" ? (object)false : throw new NotSupportedException(call.MethodName);
                // No out arguments are returned, only the result, with the call's own context.
                return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
            }
        }

        [Fact]
        public void EditsWhoseSaveFailsStayMarkedAsChanged()
        {
            var application = Program.Join().Application;
            var start = application.StartItem;
            // ClientStart sets its own start item, which the application takes only in place of none.
            application.InitializedStartItem(null);
            try
            {
                // The columns are the item table's keys, then the account keys, then every account
                // field prefixed with its table.
                var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpAccounts.Account_ID", "terpAccounts.Account_BOID" }
                    .Concat(AccountFields.Select(f => "terpAccounts." + f)).ToArray(), LicenseState.Unknown, typeof(BusinessItem));
                // The account requires its name.
                var boid = portal.GetItemIDbyGUID(Constants.Accounts.Objects.Account.Guid);
                // Each column is a tuple of name, SQL type and required flag. Fields ending in _ID
                // become bigint, Latitude and Longitude (ending in "itude") become decimal, and
                // all others nvarchar. Only Account_LastName is required.
                ClientStart.BusinessObject(boid, Constants.Accounts.Objects.Account.Guid, "", "terpAccounts", new[] { ("Account_ID", "bigint", false), ("Account_BOID", "int", false) }
                    .Concat(AccountFields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("itude") ? "decimal" : "nvarchar", f == "Account_LastName"))).ToArray());
                // Account 7, Muster AG in Bern.
                LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items WHERE Item_ID=7", "Item_BOID", boid);
                // A new guid is made for each run; the test reads no guid value.
                LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = 7", "Item_ID, Item_BOID, Item_Guid", 7L, boid, Guid.NewGuid().ToString());
                // The stored account has last name Muster AG and city Bern.
                LoggedInPortal.Rows("WHERE Account_ID = 7", "Account_ID, Account_BOID, Account_LastName, Account_City", 7L, boid, "Muster AG", "Bern");
                var previewer = new EditableAccountPreviewer(null, null);
                // Init receives the proxy as its data provider, so SaveItem finds the portal and
                // an open preview there.
                previewer.Init((IPreviewDataProvider)new OpenPreview(portal).GetTransparentProxy(), null);
                // The user cleared the name and moved the account to Biel.
                var model = new EditableAccountWidgetModel { SelectedItem = new ItemUniqueId(7, boid), CompanyName = "", City = "Biel", HasChanged = true };

                // GetAwaiter().GetResult() rethrows the task's own exception rather than an
                // AggregateException. That lets Assert.Throws see BW2DataMissingException for the
                // empty required name.
                Assert.Throws<BW2DataMissingException>(() => previewer.SaveItem(null, model).GetAwaiter().GetResult());

                // The failed save keeps HasChanged true, so the edits are not treated as saved.
                Assert.True(model.HasChanged);
            }
            finally
            {
                // The saved start item goes back even when the test fails, for later tests on the
                // same application.
                application.InitializedStartItem(start);
            }
        }
    }
}

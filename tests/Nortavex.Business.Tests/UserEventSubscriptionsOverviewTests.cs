using System.Reflection;
using Nortavex.Business.Common.ItemFollowing;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The dialog where a user picks the record types and assignments that notify them.
    /// </summary>
    public class UserEventSubscriptionsOverviewTests
    {
        private const BindingFlags Private = BindingFlags.Instance | BindingFlags.NonPublic;

        private static object Call(object target, string method) =>
            typeof(UserEventSubscriptionsOverview).GetMethod(method, Private).Invoke(target, null);

        [Fact]
        public void SaveInADialogWhoseLayoutHasNoSubscriptionGridsKeepsTheStoredSubscriptions()
        {
            Program.Join();
            // The user's stored choices: creation of record type 5, assignment through property Owner of type 6.
            LoggedInPortal.Rows("SELECT UserCreateEventSubscription_BusinessObject_ID", "UserCreateEventSubscription_BusinessObject_ID", 5L);
            LoggedInPortal.Rows("SELECT UserItemAssignmentSubscription_Item_BusinessObject_ID", "UserItemAssignmentSubscription_Item_BusinessObject_ID, UserItemAssignmentSubscription_Item_PropertyName", 6L, "Owner");
            var dialog = Program.Opened<UserEventSubscriptionsOverview>(Constants.Common.Objects.UserEventSubscriptions.Guid, 0);
            // As OnCreate loads them; the layout then holds neither grid.
            LoggedInPortal.SetField(dialog, "userCreateSubscriptions", Call(dialog, "GetUserCreateSubscriptions"));
            LoggedInPortal.SetField(dialog, "userAssignmentSubscriptions", Call(dialog, "GetUserAssignmentSubscriptions"));

            // What the Save button writes.
            Call(dialog, "Process");

            Assert.DoesNotContain(LoggedInPortal.Statements, s => s.Contains("SELECT UserCreateEventSubscription_ID"));
            Assert.DoesNotContain(LoggedInPortal.Statements, s => s.Contains("SELECT UserItemAssignmentSubscription_ID"));
        }
    }
}

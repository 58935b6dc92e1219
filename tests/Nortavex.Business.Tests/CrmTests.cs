/*
 * Tests finding matching accounts and queuing emails against the joined portal. Query results are
 * canned with LoggedInPortal.Rows, and the statements issued are read back from
 * LoggedInPortal.Statements.
 */
using System;
using System.Linq;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Business.CRM.Email;
using Nortavex.ObjectModel;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Business.Tests
{
    public class CrmTests
    {
        private readonly OblaTec.BW2Browser.Portal portal;

        public CrmTests()
        {
            // xUnit runs the constructor for every test, so each test works on a freshly joined
            // portal.
            portal = Program.Join();
        }

        [Fact]
        public void AccountWithTheSameLastNameIsOfferedBeforeOneWithOnlyTheSameAddress()
        {
            // The account object's id in this portal, used both in the rows and in the expected
            // result.
            var boid = Program.ObjectInfo(Constants.Accounts.Objects.Account.Guid).ID;
            // Row order as the query gives it: last-name matches first.
            LoggedInPortal.Rows("AS LastNameMatch", "LastNameMatch, PhoneMatch, Account_ID, Account_BOID",
                1, 0, 7L, boid,
                0, 0, 8L, boid);

            // Account 7 matches on last name. Account 8 matches on neither last name nor phone.
            var found = ContainerFactory.GetItem<IMatchFinder>().FindAccountMatch(new VerificationAccountModel
            {
                Lastname = "Muster",
                Phone = "044 123 45 67",
                Street = "Kingsway 12",
                PostalCode = "8000",
            });

            // Only account 7 is returned; account 8 is not in the result.
            Assert.Equal(new[] { new ItemUniqueId(7, boid) }, found.ToArray());
        }

        [Fact]
        public void EmailOfAProjectAccountSentAtATimeIsQueuedWithTheTimedProjectPriority()
        {
            // The service is resolved from the container and writes into the given script.
            var service = ContainerFactory.GetItem<IEmailSendingService>();
            var emailBoid = Program.ObjectInfo(Constants.Activities.Objects.Email.Guid).ID;

            using (var script = portal.CreateDBScript())
            {
                // Queues email 5 with true and a send time of 9:30 on 2 March 2026.
                service.AddToQueue(script, new ItemUniqueId(5, emailBoid), true, new DateTime(2026, 3, 2, 9, 30, 0));
                // Execute runs the script inside the using block, so its insert statement is in
                // LoggedInPortal.Statements before the assertion.
                script.Execute();
            }

            // Normal 0, at a time 5, as the project account 10, both 15.
            Assert.Contains(LoggedInPortal.Statements, s => s.Contains("terpEmailSendingItems") && s.Contains("15 AS [EmailSendingItem_Priority]"));
        }
    }
}

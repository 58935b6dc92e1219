/*
 * Runs CreateCustomerServiceEmail against a faked client and logged-in portal to check that a
 * failing generation leaves its own transaction uncommitted. The setup starts the client with the
 * columns the workflow reads, runs each IStartup of two assemblies, registers the case table as a
 * business object and supplies the rows that describe case 7. The assertion then counts the BEGIN
 * statements the portal recorded.
 */
using System;
using System.Activities;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Workflows.Business.CustomerService;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Workflows.Business.Tests
{
    public class CustomerServiceEmailTests
    {
        private const string CaseGuid = "0c5c1e6a-9f0d-4d43-9a56-2f1c8f0a0054";

        [Fact]
        public void AnEmailThatFailsToGenerateCommitsNothingToTheDatabase()
        {
            // These column names are exactly the item and case columns that the Rows answers below
            // supply.
            ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpCases.Case_ID", "terpCases.Case_BOID", "terpCases.Case_Subject" },
                LicenseState.Unknown, typeof(BusinessItem));
            // The client's start runs the IStartup parts of its assemblies.
            foreach (var name in new[] { "OblaTec.BW2Browser", "Nortavex.BW2Client.Extensions" })
                foreach (var t in Assembly.Load(name).GetTypes().Where(t => !t.IsAbstract && !t.IsInterface && typeof(IStartup).IsAssignableFrom(t)))
                {
                    // Each startup is created, initialised and disposed straight away.
                    var start = (IStartup)Activator.CreateInstance(t);
                    start.Init();
                    start.Dispose();
                }
            // The business object id registered here is the Item_BOID returned by the item rows
            // below, which links item 7 to this case table.
            ClientStart.BusinessObject(3100, CaseGuid, "", "terpCases", ("Case_ID", "bigint", false), ("Case_BOID", "int", false), ("Case_Subject", "nvarchar", false));
            // Case 7, as the database holds it.
            LoggedInPortal.Rows("SELECT Item_BOID FROM tbw2Items WHERE Item_ID=7", "Item_BOID", 3100L);
            // Item_Guid is new and random on each run; nothing below checks it.
            LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = 7", "Item_ID, Item_BOID, Item_Guid", 7L, 3100L, Guid.NewGuid().ToString());
            LoggedInPortal.Rows("WHERE Case_ID = 7", "Case_ID, Case_BOID, Case_Subject", 7L, 3100L, "Printer jams");
            var inputs = new Dictionary<string, object> { ["CaseId"] = 7L, ["TemplateSelectorGuid"] = "" };

            Assert.Throws<ArgumentException>(() => WorkflowInvoker.Invoke(new CreateCustomerServiceEmail(), inputs));

            // Two transactions reach the database, the case's open and its unlock: the failed
            // generation's own is not committed.
            Assert.Equal(2, LoggedInPortal.Statements.Count(s => s == "BEGIN  "));
        }
    }
}

/*
 * Maps business-object ids to the builders for item-subscription notifications. The map is built
 * once in the constructor and only looked up afterwards. Several ids use the same builder type,
 * each with its own instance. Ids in the sales and debtor document group that are not listed
 * explicitly get a SalesDocumentNotificationBuilder. Callers either test an id with
 * BusinessObjectSupported or get null from GetItemSubscriptionBuilder for an id that is not in the
 * map.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System.Collections.Generic;
using static Nortavex.Business.Constants.Accounts.Objects;
using static Nortavex.Business.Constants.Activities.Objects;
using static Nortavex.Business.Constants.CustomerServices.Objects;
using static Nortavex.Business.Constants.Projects.Objects;
using static Nortavex.Business.Constants.Purchase.Objects;
using static Nortavex.Business.Constants.Sales.Groups;
using static Nortavex.Business.Constants.Sales.Objects;
using Nortavex.Business.Service.ItemFollowing.Builders;

namespace Nortavex.Business.Common.ItemFollowing
{
    public class ItemSubscriptionBuilderProvider : IItemSubscriptionBuilderProvider
    {
        private readonly Portal portal;
        /// <summary>
        /// Filled only by GetBuilders during construction. Both lookup methods read from it.
        /// </summary>
        protected Dictionary<long, IItemSubscriptionBuilder> builders;

        public ItemSubscriptionBuilderProvider(Portal portal)
        {
            // Must be set before GetBuilders runs, because every builder is constructed with it.
            this.portal = portal;

            // GetBuilders is virtual and runs inside this constructor. An override therefore
            // executes before any subclass constructor body has set that subclass's own fields.
            builders = GetBuilders();
        }

        protected virtual Dictionary<long, IItemSubscriptionBuilder> GetBuilders()
        {
            // The collection initializer calls Add for each entry, so a repeated id would throw at
            // construction. Every listed id must be distinct.
            var boidToNotificationbuilder = new Dictionary<long, IItemSubscriptionBuilder>
            {
                { Account.Id, new AccountNotificationBuilder(portal)},
                { Appointment.Id, new AppointmentNotificationBuilder(portal) },
                { Email.Id, new EmailNotificationBuilder(portal) },
                { Task.Id, new ActivityNotificationBuilder(portal) },
                { TelephoneCall.Id, new ActivityNotificationBuilder(portal) },
                { Question.Id, new QuestionNotificationBuilder(portal) },
                { ChangeRequest.Id, new CaseNotificationBuilder(portal)},
                { Constants.CustomerServices.Objects.Expense.Id, new ExpenseNotificationBuilder(portal) },
                { Constants.CustomerServices.Objects.ExpenseReport.Id, new ExpenseReportNotificationBuilder(portal) },
                { SupportRequest.Id, new ServiceOrderNotificationBuilder(portal)},
                { ConstructionProject.Id , new ProjectNotificationBuilder(portal)},
                { Constants.Projects.Objects.Project.Id , new ProjectNotificationBuilder(portal)},
                { Opportunity.Id , new ProjectNotificationBuilder(portal)},
                { Constants.Purchase.Objects.Invoice.Id, new CreditorInvoiceNotificationBuilder(portal)},
                { Constants.Purchase.Objects.Order.Id, new PurchaseDocumentNotificationBuilder(portal) },
                { Constants.Purchase.Objects.PaymentOrder.Id, new CreditorPaymentOrderNotificationBuilder(portal)},
                { RequestForQuotation.Id, new PurchaseDocumentNotificationBuilder(portal) },
                { Quote.Id, new QuoteNotificationBuilder(portal) },
                { VersionedContract.Id, new SalesDocumentNotificationBuilder(portal) }
            };

            // Explicit entries take precedence over the group. For example, if the Quote id is
            // also a group member, it keeps its QuoteNotificationBuilder, and only unlisted
            // members get the sales document builder.
            foreach (var memberId in SalesAndDebtorDocuments.MemberIds)
            {
                if (!boidToNotificationbuilder.ContainsKey(memberId))
                {
                    boidToNotificationbuilder.Add(memberId, new SalesDocumentNotificationBuilder(portal));
                }
            }

            return boidToNotificationbuilder;
        }

        public virtual bool BusinessObjectSupported(long boid)
        {
            return builders.ContainsKey(boid);
        }

        public virtual IItemSubscriptionBuilder GetItemSubscriptionBuilder(long boid)
        {
            if (!BusinessObjectSupported(boid))
            {
                // Unsupported ids yield null rather than an exception, so callers must check the
                // result.
                return null;
            }

            return builders[boid];
        }
    }
}

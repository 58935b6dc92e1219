/*
 * Keeps one credit-limit overrun message per account in step with the account's balance.
 * ChangeMessage compares total sales with the limit and, depending on whether a message ID is
 * already known, creates, updates or deletes the message. Creating opens the account for writing,
 * adds a child item, fills its translated captions through SetCaptions, links it to the account
 * and saves it. Updating reopens the existing message and rewrites only its captions. Sales and
 * purchase limits share this code and differ only in the caption text and category chosen from
 * MessageType.
 */
namespace Nortavex.Business.Sales
{
    using OblaTec.BW2Browser;
    using System.Diagnostics;

    class AccountLimitMessageUpdater
    {
        /// <summary>
        /// Portal used to open the account, resolve item IDs from GUIDs and create the message;
        /// UpdateMessage and DeleteMessage call Portal.CurrentInstance instead.
        /// </summary>
        OblaTec.BW2Browser.Portal _portal;
        /// <summary>
        /// Static, so every instance writes through this one trace source and its listener
        /// configuration.
        /// </summary>
        public static TraceSource ts = new TraceSource("Business.Logistics");

        public AccountLimitMessageUpdater(Portal portal)
        {
            _portal = portal;
        }

        /// <summary>
        /// A messageId of 0 means no message exists yet, and a limit of 0 counts as no limit.
        /// Example: totalSales 1250, limit 1000 and messageId 0 create a message with overrun 250.
        /// The same figures with messageId 42 update that message. totalSales 900, or limit 0, with
        /// messageId 42 delete it. totalSales equal to the limit is not an overrun.
        /// </summary>
        public void ChangeMessage(long accountId, decimal totalSales, decimal limit, MessageType type, long messageId = 0)
        {
            if ((totalSales > limit) && limit != 0)
            {
                if (messageId == 0)
                {
                    ts.TraceEvent(TraceEventType.Information, 1, "Creating {0} message for account {1}, balance {2:f2}, credit limit {3:f2}", type, accountId, totalSales, limit);
                    this.CreateMessage(accountId, totalSales - limit, type);
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Information, 1, "Updating {0} message for account {1}, balance {2:f2}, credit limit {3:f2}", type, accountId, totalSales, limit);
                    UpdateMessage(messageId, totalSales - limit, type);
                }
            }
            else
            {
                // Within the limit and no existing message: nothing happens and nothing is traced.
                if (messageId != 0)
                {
                    ts.TraceEvent(TraceEventType.Information, 1, "Deleting {0} message for account {1}, balance {2:f2}, credit limit {3:f2}", type, accountId, totalSales, limit);
                    DeleteMessage(messageId);
                }
            }
        }

        /// <summary>
        /// Writes the same message into ten caption properties, Caption_Caption01 to
        /// Caption_Caption10, translating it once per number. The bracketed placeholders are filled
        /// from the values set below: the overrun to two decimals and the currency in short form.
        /// </summary>
        public void SetCaptions(OblaTec.BW2Browser.BusinessObjects.BusinessItem bi, decimal overrun, MessageType type)
        {
            Nortavex.LocalizableMessage lm;

            if (type == MessageType.SalesCreditLimit)
            {
                lm = new Nortavex.LocalizableMessage("SalesCreditLimitOverrunErrorMessage", "Sales credit limit is exceeded by [{overrun:f2}] [{currency:Short}]");
            }
            else
            {
                lm = new Nortavex.LocalizableMessage("PurchaseCreditLimitOverrunErrorMessage", "Purchase credit limit is exceeded by [{overrun:f2}] [{currency:Short}]");
            }

            lm.SetDecimal("overrun", overrun);
            // The currency shown is the base currency from the shared calculator factory; it is
            // not read from the account.
            lm.SetId("currency", Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id);
            for (int i = 1; i <= 10; i++)
            {
                // Example: i = 7 formats as "07", which gives property Caption_Caption07 and the
                // translation for number 7.
                bi.Properties["Caption_Caption" + string.Format("{0:00}", i)].Value = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(lm, i);
            }
        }

        /// <summary>
        /// The message is created as a child of the account, which is opened for writing. Its ID is
        /// what later calls pass to UpdateMessage or DeleteMessage as messageId.
        /// </summary>
        public void CreateMessage(long accountId, decimal overrun, MessageType type)
        {
            var ai = _portal.OpenItem(accountId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, null);

            var bi = ai.CreateItem("b32531fa-6756-45b7-8294-395b8706b1c6", false); //message rule

            SetCaptions(bi, overrun, type);
            // The category is the only field besides the captions that differs between sales and
            // purchase messages.
            if (type == MessageType.SalesCreditLimit)
            {
                bi.Properties["ItemMessage_Category_Dimension_ID"].Value = _portal.GetItemIDbyGUID("5df14565-df84-4314-b6f6-8427b5eb75f9");// ItemMessagCategory_Caption 'Sales Credit Limit Overrun'
            }
            else
            {
                bi.Properties["ItemMessage_Category_Dimension_ID"].Value = _portal.GetItemIDbyGUID("e889640f-52c9-43e0-9f6e-6c3a0cfa8c91");// ItemMessagCategory_Caption 'Purchase Credit Limit Overrun'
            }
            // Links the message to the account, then switches on every module flag listed below.
            bi.Properties["ItemMessage_Item_ID"].Value = ai.ID;
            bi.Properties["ItemMessage_ModuleAccounts"].Value = true;
            bi.Properties["ItemMessage_ModuleSales"].Value = true;
            bi.Properties["ItemMessage_ModuleSalesChange"].Value = true;

            bi.Properties["ItemMessage_ModuleDebtors"].Value = true;
            bi.Properties["ItemMessage_ModuleDebtorsChange"].Value = true;

            bi.Properties["ItemMessage_ModuleServices"].Value = true;
            bi.Properties["ItemMessage_ModuleServicesChange"].Value = true;

            bi.Properties["ItemMessage_ModuleHelpDesk"].Value = true;
            bi.Properties["ItemMessage_ModuleHelpDeskChange"].Value = true;

            bi.SaveAndClose();
        }

        public void UpdateMessage(long messageId, decimal overrun, MessageType type)
        {
            var bi = OblaTec.BW2Browser.Portal.CurrentInstance.OpenItem(messageId, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal, null);
            SetCaptions(bi, overrun, type);
            bi.SaveAndClose();
        }

        public void DeleteMessage(long messageId)
        {
            // Deletion needs the message's ID plus the item ID resolved from the same GUID that
            // CreateMessage uses to create the message.
            OblaTec.BW2Browser.Portal.CurrentInstance.DeleteItem(messageId, _portal.GetItemIDbyGUID("b32531fa-6756-45b7-8294-395b8706b1c6"));
        }
    }
}

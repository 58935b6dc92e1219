/*
 * Sales documents preview extended with an eShop import menu item for users in the e-commerce
 * role. Clicking it runs the shop order import in a background process that cannot be cancelled.
 * Three handlers are wired to the import service: progress goes to the background process, amount
 * differences are collected and optionally questioned, and failing orders can be skipped. The
 * handlers are removed after the import. A summary of amount differences is sent to the current
 * user even if the import stopped with an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Business.Preview.Sales
{
   public class SearchDocuments : CustomizablePreview
   {
      private const string ImportFromEShop = "ImportFromEShop";

      protected override void OnCreate()
      {
         base.OnCreate();
         if (Portal.User.IsInRole(Constants.Security.Roles.ECommerce.Guid))
         {
            // The properties string places the item in an eShop group.
            Menus.Add(ImportFromEShop, "ImportFromWebShop", "LogProductsShop", string.Empty)[MenuItem.PROPERTIES_KEY] = "group=eshop;groupText=eShop";
         }
      }

      protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons button)
      {
         // The base handler runs for every click; the import starts only for a left click on this
         // item.
         base.OnMenuItemClickInternal(sender, button);
         if (button != MouseButtons.Left)
            return;

         if (sender.Key != ImportFromEShop)
            return;

         this.ExecuteAsBackgroundProcess<IInteractive>(new BackgroundProcessSettings
         {
            Title = "SalesDocuments",
            KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted,
            IsAutoDispose = true,
            IsAllowCancel = false
         }, ImportShopSalesDocuments);
      }

      private void ImportShopSalesDocuments(IBackgroundProcess backgroundProcess, IInteractive interactive)
      {
         var continueOnAmountValidation = false;
         // Keyed by sales document number and holding the amount difference; it feeds the summary
         // notification.
         var amountValidationErrors = new Dictionary<int, decimal>();
         EventHandler<ProgressEventArgs> onProgressChanged = (sender_p, e) =>
         {
            backgroundProcess.OnProgressChanged(e);
         };

         EventHandler<IEShopImport.OrderValidationEventArgs> onOrderValidation = (sender_p, e) =>
         {
            amountValidationErrors.Add(e.SalesDocumentNumber, e.TotalAmountDifference);

            // Yes stops further questions, so later differences are only recorded. No aborts the
            // import by throwing a user cancellation. Cancel continues and asks again on the next
            // difference. Recording happens before the question, so each difference appears in the
            // summary whatever the answer.
            if (!continueOnAmountValidation)
            {
               var message = new LocalizableMessage("ShopOrderValidationWarning", "Total amount of the imported sales document differs from the shop order total amount for [{totalAmountDifference:f2}]. Would you like to continue? Press [Yes] to continue and ignore any differences, [No] to stop the import or [Cancel] to continue the import but be notified on the next validation failure. Regardless of your choice, you will receive a notification with the summary of amount validation errors");
               message.SetDecimal("totalAmountDifference", e.TotalAmountDifference);
               var result = interactive.Ask(new AskInformationInfo<YesNoCancelResult>
               {
                  Message = LocalizableMessageTranslator.Translate(message)
               });

               if (result == YesNoCancelResult.Yes)
               {
                  continueOnAmountValidation = true;
               }
               else if (result == YesNoCancelResult.No)
               {
                  throw new BW2CancelledByUserException("Cancelled", null);
               }
            }
         };
         EventHandler<IEShopImport.OrderErrorEventArgs> onOrderError = (sender_p, e) =>
         {
            var message = new LocalizableMessage("ShopOrderErrorQuestion", "Import of sales document with key [{key}] has failed. Would you like to continue? Press [Yes] to continue and skip the document, [No] to stop the import. After skipping a valid shop order, you should manually create a sales document in Prime in order not to lose the order. If you stop the import, you will be able to analyze the data in the transaction details and retry importing the order. Details: [{message}]");
            message.SetString("key", e.Key);
            message.SetString("message", e.Message);
            if (interactive.Ask(new AskInformationInfo<YesNoResult>
            {
               Message = LocalizableMessageTranslator.Translate(message)
            }) == YesNoResult.Yes)
            {
               // Only Yes marks the order as skipped; any other answer leaves Skip unchanged.
               e.Skip = true;
            }
         };
         var importService = ContainerFactory.GetItem<IEShopImport>();
         // Initialize is called before subscribing, and the handlers are removed after
         // ImportOrders, so they are attached only for that run.
         importService.Initialize();
         importService.OnProgressChanged += onProgressChanged;
         importService.OnOrderValidation += onOrderValidation;
         importService.OnOrderError += onOrderError;

         try
         {
            importService.ImportOrders();
         }
         finally
         {
            importService.OnProgressChanged -= onProgressChanged;
            importService.OnOrderValidation -= onOrderValidation;
            importService.OnOrderError -= onOrderError;

            // Runs after a failure or a user cancellation too, so differences recorded up to that
            // point still reach the user.
            TryCreateUserNotification(amountValidationErrors);
         }
      }

      private void TryCreateUserNotification(Dictionary<int, decimal> amountValidationErrors)
      {
         if (!amountValidationErrors.Any())
            return;

         // The body has one line per document, such as "1042: 12.50", with amounts to two
         // decimals. Nothing is sent when no difference was recorded.
         ContainerFactory.GetItem<INotificationService>().TryCreateCurrentUserNotification(new NotificationParameters(Nortavex.ObjectModel.ItemUniqueId.Empty, new LocalizableMessage("ShopOrderValidationErrorsNotificationSubject", "Sales document validation failed"), new LocalizableMessage(text: string.Join(Environment.NewLine, amountValidationErrors.Select(x => $"{x.Key}: {x.Value:f2}")))));
      }
   }
}

/*
 * Adds each item's additional information and the statement's translated status to the
 * credit/debit notification model built by the base previewer.
 */
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview.CreditDebitNotification;
using Nortavex.Previews;

namespace Nortavex.Business.Preview.Finance
{
    public class CreditDebitNotificationPreviewer :
        FinancialStatementPreviewerBase<CreditDebitNotificationItemModel, CreditDebitNotificationModel, CreditDebitNotificationControl>
    {
        public CreditDebitNotificationPreviewer(IBusinessItemTextService businessItemTextService) : base(businessItemTextService)
        {
        }

        protected override void InitItemModel(CreditDebitNotificationItemModel item, ITableRow row)
        {
            item.Information = row["FinancialStatementItem_AdditionalInfo"]?.ToString();
        }

        protected override void InitModel(CreditDebitNotificationModel model, ITableRow row)
        {
            // The raw status becomes a translation key, e.g. status 2 gives
            // FinancialStatementStatus_2.
            model.Status = DataProvider.Portal.Translation.GetTranslationText(
                $"FinancialStatementStatus_{row["FinancialStatement_Status"]}");
        }
    }
}

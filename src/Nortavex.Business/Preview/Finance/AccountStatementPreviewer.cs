/*
 * Adds the statement's opening and closing balances to the account statement model and leaves the
 * item models as the base previewer builds them.
 */
using System;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Preview;
using Nortavex.Controls.Preview.AccountStatement;
using Nortavex.Previews;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Preview.Finance
{
    public class AccountStatementPreviewer : 
        FinancialStatementPreviewerBase<FinancialStatementItemModel, AccountStatementModel, AccountStatementControl>
    {
        public AccountStatementPreviewer(IBusinessItemTextService businessItemTextService) : base(businessItemTextService)
        {
        }

        protected override void InitItemModel(FinancialStatementItemModel item, ITableRow row)
        {
            // Do nothing
        }

        protected override void InitModel(AccountStatementModel model, ITableRow row)
        {
            // Both balances come from columns that the base class's GeneralSQL selects, so this
            // conversion depends on them staying in that query.
            model.ClosingBalance = Convert.ToDecimal(row["FinancialStatement_ClosingBalance"]);
            model.OpeningBalance = Convert.ToDecimal(row["FinancialStatement_OpeningBalance"]);
        }
    }
}

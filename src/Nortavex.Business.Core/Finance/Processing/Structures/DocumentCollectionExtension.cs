using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.Processing.Structures
{
    /// <summary>
    /// Balance helpers over typed documents.
    /// </summary>
    public static class DocumentCollectionExtension
    {
        /// <summary>
        /// Sums the amounts signed by BalanceSign; returns 0 when empty and throws when company or
        /// currency differ from the first document.
        /// </summary>
        public static decimal CalculateBalance(this IEnumerable<DocumentData> documents)
        {
            if (!documents.Any())
                return 0.00M;

            var companyId = documents.First().CompanyId;
            var currencyId = documents.First().CurrencyId;

            // The checks run lazily inside Sum, so a mismatch throws partway through, and the
            // sequence is enumerated more than once.
            return documents.Sum(x =>
            {
                if (x.CompanyId != companyId)
                    throw new ArgumentException($"Balance can be calculated only over documents with the same company. Document {x.DocumentNumber} / {x.DocumentId} company {x.CompanyId}, expecting {companyId}");

                if (x.CurrencyId != currencyId)
                    throw new ArgumentException($"Balance can be calculated only over documents with the same currency. Document {x.DocumentNumber} / {x.DocumentId} currency {x.CurrencyId}, expecting {currencyId}");

                //Most document are saved with minus signs to "books" in Nortavex.Business.Finance.Booking.FinancialDocumentProcessor.SaveAlreadyAccountedDocument
                //If BalanceSign is 1 than it means that it has to be the same sign as already accounted document has
                //If BalanceSign is -1 then it means that the sign is the opposite to the already accounted document sign
                return x.Amount * x.BalanceSign;
            });
        }
    }
}

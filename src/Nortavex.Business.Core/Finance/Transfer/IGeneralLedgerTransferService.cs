/*
 * Runs a general ledger transfer from parameters, reporting progress through a callback and taking
 * a cancellation token.
 */
using System;
using System.Threading;

namespace Nortavex.Business.Finance.Transfer
{
    public interface IGeneralLedgerTransferService
    {
        GeneralLedgerTransferResults Transfer(GeneralLedgerTransferParameters parameters, Action<ProgressEventArgs> progressChangedHandler, CancellationToken cancellationToken);
    }
}

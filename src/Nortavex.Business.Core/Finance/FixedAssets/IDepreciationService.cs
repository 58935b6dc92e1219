/*
 * Creates transactions for listed fixed assets over a period, taking a cancellation token and a
 * progress callback, and returns valuations in a long-keyed dictionary.
 */
using System.Collections.Generic;
using System.Threading;

namespace Nortavex.Business.Finance.FixedAssets
{
    using System;

    public interface IDepreciationService
    {
        void CreateTransactions(DateTimeInterval period, IReadOnlyList<long> fixedAssetIds, CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange);

        IDictionary<long, FixedAssetValuation> GetFixedAssetValues(IReadOnlyList<long> fixedAssetIds);
    }
}

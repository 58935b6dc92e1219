/*
 * Creates processing builders for one financial statement item and exposes its mode, an integer
 * order, a caption key and a search-by-reference flag.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public interface IBuilderFactory
    {
        BuilderFactoryMode Mode { get; }
        int Order { get; }
        bool IsSearchByReference { get; }
        string CaptionKey { get; }

        IEnumerable<IProcessingBuilder> Create(FinancialStatementItem item);
    }
}

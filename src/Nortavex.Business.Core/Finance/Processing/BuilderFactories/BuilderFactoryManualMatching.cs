/*
 * Streams candidate builders for manual matching from every manual-mode factory in Order sequence,
 * with progress reports and cancellation. The factories are wrapped and cached once in a static
 * list on first construction. A reference-search factory that yields builders ends the search, so
 * weaker searches after it are skipped.
 */
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public class BuilderFactoryManualMatching
    {
        private static List<FactoryModel> FactoryModels;

        private static void CreateFactories(IDataLoader loader)
        {
            if (FactoryModels != null)
                return;

            FactoryModels = ContainerFactory.GetItem<IEnumerable<IBuilderFactory>>()
                .Where(x => x.Mode == BuilderFactoryMode.Manual)
                .OrderBy(x => x.Order)
                .Select(x=>new FactoryModel(x))
                .ToList();

            if (!FactoryModels.Any())
                throw new InvalidOperationException("No builder factories registered for manual matching");
        }

        public BuilderFactoryManualMatching(IDataLoader loader)
        {
            CreateFactories(loader);
        }

        public IEnumerable<IProcessingBuilder> Create(FinancialStatementItem item, CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            int counter = 1;
            foreach(var factorModel in FactoryModels)
            {
                // Cancellation is checked only between factories. A factory that has started runs
                // to completion.
                if (cancellationToken.IsCancellationRequested)
                    break;

                // The counter counts factories started. With three factories, the reports read
                // 1/3, 2/3 and 3/3.
                progressChange?.Invoke(new ProgressEventArgs(counter++, FactoryModels.Count, new LocalizableMessage(factorModel.CaptionKey)));

                // ToList runs the factory once, so yielding its builders and the Any check below
                // do not enumerate it twice.
                var builders = factorModel.Factory.Create(item).ToList();
                foreach (var b in builders)
                {
                    yield return b;
                }
                if (factorModel.IsSearchByReference && builders.Any())
                    break;
            }
        }

        /// <summary>
        /// Thin wrapper that forwards the flag and caption from the wrapped factory.
        /// </summary>
        private class FactoryModel
        {
            public IBuilderFactory Factory { get; }
            public bool IsSearchByReference { get { return Factory.IsSearchByReference; } }
            public string CaptionKey { get { return Factory.CaptionKey; } }

            public FactoryModel(IBuilderFactory factory)
            {
                Factory = factory;
            }
        }
    }
}

/*
 * Picks at most one processing builder for a statement item without user input. The automatic-mode
 * factories are fetched once from the container, sorted by Order and cached in a static list
 * shared by every instance. Create asks them in that order and lets the first factory that yields
 * anything decide the outcome.
 */
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.Processing.BuilderFactories
{
    public class BuilderFactoryAutomaticMatching
    {
        private static IEnumerable<IBuilderFactory> Factories;

        private static void CreateFactories(IDataLoader loader)
        {
            if (Factories != null)
                return;

            Factories = ContainerFactory.GetItem<IEnumerable<IBuilderFactory>>()
                .Where(x => x.Mode == BuilderFactoryMode.Automatic)
                .OrderBy(x => x.Order)
                .ToList();

            if (!Factories.Any())
                throw new InvalidOperationException("No builder factories registered for automatic matching");
        }

        public BuilderFactoryAutomaticMatching(IDataLoader loader)
        {
            CreateFactories(loader);
        }

        public IProcessingBuilder Create(FinancialStatementItem item)
        {
            foreach (var factory in Factories)
            {
                var builders = factory.Create(item).ToList();
                // Exactly one candidate is returned. Two or more make the match ambiguous, so the
                // result is null and later factories are not tried.
                if (builders.Any())
                {
                    if (builders.Count() == 1)
                        return builders.Single();
                    else
                        return null;
                }
            }
            return null;
        }
    }
}

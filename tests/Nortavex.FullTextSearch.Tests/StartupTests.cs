/*
 * Checks that a custom index definition provider registered in the container replaces the built-in
 * one once Startup.Init has run.
 */
using System.Collections.Generic;
using Xunit;

namespace Nortavex.FullTextSearch.Tests
{
    public class StartupTests
    {
        /// <summary>
        /// A provider with no definitions, used only as an object to compare by reference.
        /// </summary>
        private class CustomProvider : ICustomFTIndexDefinitionProvider
        {
            public IDictionary<string, FTIndexDefinition> GetFullTextIndexDefinitions() => new Dictionary<string, FTIndexDefinition>();

            public FTIndexDefinition TryGetFullTextIndexDefinition(string id) => null;
        }

        [Fact]
        public void Init_ServesARegisteredCustomProviderInPlaceOfTheBuiltInOne()
        {
            var custom = new CustomProvider();
            // Init runs before the custom registration, so the test covers a registration made
            // after startup still being the one resolved for IFTIndexDefinitionProvider.
            new Startup().Init();
            ContainerFactory.RegisterInstance<ICustomFTIndexDefinitionProvider>(c => custom);

            Assert.Same(custom, ContainerFactory.GetItem<IFTIndexDefinitionProvider>());
        }
    }
}

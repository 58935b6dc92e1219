/*
 * Exposes the currency calculator through a static Instance property that resolves
 * ICurrencyCalculator from ContainerFactory on every read; the class itself cannot be
 * instantiated.
 */
using System;

namespace Nortavex.Business
{
    public sealed class CurrencyCalculatorFactory
    {

        private CurrencyCalculatorFactory() { }

        [Obsolete("CurrencyCalculatorFactory is deprecated, please get currencyCalculator from ContainerFactory")]
        public static ICurrencyCalculator Instance
        {
            get
            {
                return ContainerFactory.GetItem<ICurrencyCalculator>();
            }
        }
    }
}

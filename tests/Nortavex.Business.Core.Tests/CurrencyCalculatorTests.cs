/*
 * Tests a currency calculator that runs on the fixed rates of TestCurrencies. It covers conversion
 * into the base currency, conversion between two foreign currencies, rounding to a currency's
 * sales step, and refusal of an unknown currency or a zero rate. xUnit makes a new class instance
 * for each test, so each test gets its own calculator.
 */
using System;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class CurrencyCalculatorTests
    {
        /// <summary>
        /// CreateTestInstance takes the in-memory TestCurrencies loader, so every rate below comes
        /// from that class's dictionary.
        /// </summary>
        private readonly CurrencyCalculator calculator = CurrencyCalculator.CreateTestInstance(new TestCurrencies());

        [Fact]
        public void ChangesIntoBaseCurrencyAndAcrossCurrencies()
        {
            var date = new DateTime(2024, 3, 1);
            // EUR to CHF at 0.95 gives 100 × 0.95 = 95.00. The next assertion divides that by
            // USD's 0.9, giving 105.555…, which rounds to 105.56.
            Assert.Equal(95.00m, calculator.Change(100m, TestCurrencies.Eur, TestCurrencies.Chf, TestCurrencies.Company, date));
            // EUR to USD goes through the base currency: 0.95 / 0.9.
            Assert.Equal(105.56m, calculator.Change(100m, TestCurrencies.Eur, TestCurrencies.Usd, TestCurrencies.Company, date));
            // TestCurrencies holds no CHF rate, so the rate of 1 for the base currency to itself
            // is expected without one.
            Assert.Equal(1m, calculator.GetExchangeRate(TestCurrencies.Chf, TestCurrencies.Company, date));
        }

        [Fact]
        public void RoundsSalesAmountsToTheCurrencysStep()
        {
            // CHF's step is 0.05. 10.03 lies nearer 10.05 and 10.02 lies nearer 10.00.
            Assert.Equal(10.05m, calculator.RoundSalesAmount(10.03m, TestCurrencies.Chf).Value);
            Assert.Equal(10.00m, calculator.RoundSalesAmount(10.02m, TestCurrencies.Chf).Value);
            // Difference is the rounded value minus the input: 10.00 − 10.02 = −0.02.
            Assert.Equal(-0.02m, calculator.RoundSalesAmount(10.02m, TestCurrencies.Chf).Difference);
        }

        [Fact]
        public void RefusesUnknownCurrencyAndExplicitZeroRate()
        {
            // No currency with id 99 is loaded, so the lookup fails with the calculator's own
            // exception type.
            Assert.Throws<CurrencyException>(() => calculator.GetExchangeRate(99, TestCurrencies.Company, DateTime.Today));
            // A rate given as 0 is refused outright rather than producing an amount of 0.
            Assert.Throws<ArgumentOutOfRangeException>(() => calculator.ChangeUsingRate(5m, TestCurrencies.Eur, TestCurrencies.Chf, 0m));
        }
    }
}

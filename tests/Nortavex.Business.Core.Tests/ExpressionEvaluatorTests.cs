using System.Collections.Generic;
using System.Globalization;
using Nortavex.Business.MathEvaluator;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class ExpressionEvaluatorTests
    {
        [Fact]
        public void NegativeNumberInParenthesesIsItsOwnOperand()
        {
            // Set up as the account balance report does, without a data table for plain numbers.
            var evaluator = new ExpressionEvaluator(CultureInfo.InvariantCulture, new Dictionary<string, string>(), "FinAccIDLong", false, "FinancialAccount_Saldo_BC");

            Assert.Equal(12m, evaluator.Evaluate("10-(-2)", null));
            Assert.Equal(-6m, evaluator.Evaluate("3*(-2)", null));
        }
    }
}

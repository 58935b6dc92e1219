/*
 * Checks filter expressions against an object's properties: IsFilterMatched evaluates a criteria
 * string on one instance, and IsFilterExpressionValid parses a string against a type's properties.
 */
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class FilteringTests
    {
        public class Mail
        {
            public string Sender { get; set; }

            public string Subject { get; set; }

            public int Priority { get; set; }
        }

        [Fact]
        public void ConditionMatchesItsItems()
        {
            var mail = new Mail { Sender = "Billing@Example.org", Subject = "Invoice 7", Priority = 2 };

            // The mixed-case sender matches the lower-case text, so Contains ignores case here,
            // and the Or needs only its first operand to be true.
            Assert.True(mail.IsFilterMatched("Contains([Sender], 'billing@') Or Contains([Sender], 'sales@')"));
            Assert.True(mail.IsFilterMatched("[Priority] = '2' And Not Contains([Subject], 'Reminder')"));
            Assert.False(mail.IsFilterMatched("[Priority] > 2"));
        }

        [Fact]
        public void ConditionIsValidOnlyWhenItParsesOverTheTypesProperties()
        {
            // A ? parameter placeholder is accepted, while an unknown property or an unterminated
            // string literal makes the expression invalid.
            Assert.True(typeof(Mail).IsFilterExpressionValid("Contains([Subject], ?) And [Priority] >= 1"));
            Assert.False(typeof(Mail).IsFilterExpressionValid("[Recipient] = 'x'"));
            Assert.False(typeof(Mail).IsFilterExpressionValid("[Subject] = 'unterminated"));
        }
    }
}

/*
 * Checks that CampaignGenerateEmail, invoked with a project account but no template selector,
 * fails with an ArgumentException whose message names the missing selector.
 */
using System;
using System.Activities;
using System.Collections.Generic;
using Nortavex.Workflows.Business.Projects;
using Xunit;

namespace Nortavex.Workflows.Business.Tests
{
    public class CampaignGenerateActivityTests
    {
        [Fact]
        public void Execute_RefusesToGenerateWithoutATemplateSelector()
        {
            var inputs = new Dictionary<string, object> { ["ProjectAccountId"] = 12L };

            var error = Assert.Throws<ArgumentException>(() => WorkflowInvoker.Invoke(new CampaignGenerateEmail(), inputs));
            Assert.Contains("template selector is not defined", error.Message);
        }
    }
}

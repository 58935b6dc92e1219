/*
 * Checks that GetCampaignTargetStatus refuses a ProjectAccountId of 0 with an ArgumentException
 * asking for a valid project account id.
 */
using System;
using System.Activities;
using System.Collections.Generic;
using Nortavex.Workflows.Business.Projects;
using Xunit;

namespace Nortavex.Workflows.Business.Tests
{
    public class GetCampaignTargetStatusTests
    {
        [Fact]
        public void Execute_RejectsAnUnboundTargetId()
        {
            var inputs = new Dictionary<string, object> { ["ProjectAccountId"] = 0L };

            var error = Assert.Throws<ArgumentException>(() => WorkflowInvoker.Invoke(new GetCampaignTargetStatus(), inputs));
            Assert.Contains("valid project account id", error.Message);
        }
    }
}

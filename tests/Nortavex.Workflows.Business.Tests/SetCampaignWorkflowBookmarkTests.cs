/*
 * Checks that the campaign bookmark command, built by reflection from its type name, carries the
 * workflow instance ID from its parameters into URL state that a second command can restore.
 */
using System;
using System.Collections;
using OblaTec.BusinessSuite;
using Xunit;

namespace Nortavex.Workflows.Business.Tests
{
    public class SetCampaignWorkflowBookmarkTests
    {
        // Made the way the external input action makes its command: from the type name, with the
        // portal and the dimension's parameter.
        private static IExternalInputActionCommand Create() =>
            (IExternalInputActionCommand)Activator.CreateInstance(
                Type.GetType("Nortavex.Business.Activities.Generation.SetCampaignWorkflowBookmark, Nortavex.Workflows.Business", true),
                null, "Yes");

        [Fact]
        public void TheWorkflowInstanceTravelsThroughTheUrlStateAndABadTokenIsRefused()
        {
            var generated = Create();
            // No URL state is given, so the command must take the instance ID from the parameter
            // table, held here as a long.
            generated.Initialize(null, new Hashtable { ["Activity_WorkflowInstance_ID"] = 4711L });
            var state = generated.GetUrlState();

            var clicked = Create();
            // Restoring from the state alone must give back the same state.
            clicked.Initialize(state);
            Assert.Equal(state, clicked.GetUrlState());
            // A fresh command's state differs, so the state depends on the instance ID.
            Assert.NotEqual(state, Create().GetUrlState());

            // Malformed state is refused, as is a table without the instance ID.
            Assert.Throws<ArgumentException>(() => Create().Initialize("eHl60"));
            Assert.Throws<ArgumentException>(() => Create().Initialize(null, new Hashtable()));
        }
    }
}

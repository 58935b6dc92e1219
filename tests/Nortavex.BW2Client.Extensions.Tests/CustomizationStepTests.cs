/*
 * Checks the text of the action availability step and its argument rules. One select flag plus the
 * ribbon flag is accepted, while both select flags together, or no ribbon flag, make the
 * constructor throw ArgumentException.
 */
using System;
using Nortavex.BW2Client.Extensions.Customizations.Action;
using Xunit;
using static OblaTec.BW2Browser.Infos.ActionInfo;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class CustomizationStepTests
    {
        [Fact]
        public void ActionAvailabilityStepTakesOneControlAvailabilityAndAtLeastOneRibbonFlag()
        {
            var step = new ChangeActionAvailabilityStep(7, "Print", ControlActionAvailability.SingleSelect | ControlActionAvailability.Ribbon);

            // The expected text must match exactly, spacing included.
            Assert.Equal("Change action [Print] availability in controls to [SingleSelect] and available in  [Ribbon]", step.ToString());
            Assert.Throws<ArgumentException>(() => new ChangeActionAvailabilityStep(7, "Print", ControlActionAvailability.SingleSelect | ControlActionAvailability.MultipleSelect | ControlActionAvailability.Ribbon));
            Assert.Throws<ArgumentException>(() => new ChangeActionAvailabilityStep(7, "Print", ControlActionAvailability.SingleSelect));
        }
    }
}

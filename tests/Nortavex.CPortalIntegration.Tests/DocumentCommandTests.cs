/*
 * Checks which document commands are enabled for given operation flags and ownership, and which
 * child actions the property-change command offers. Each child is rendered as "name:mode", or "-"
 * for a separator, so a whole menu can be compared as one string sequence.
 */
using System.Linq;
using Nortavex.CPortalIntegration.DocumentManagement.Commands;
using OblaTec.BW2Browser.Tools;
using Xunit;

namespace Nortavex.CPortalIntegration.Tests
{
    public class DocumentCommandTests
    {
        private static string Describe(object info)
        {
            // Child action data must be PropertyChangeActionInfo; the cast throws on anything
            // else.
            var p = (PropertyChangeActionInfo)info;
            return p.IsSeparator ? "-" : p.PropertyName + ":" + p.PropertyExpansionMode;
        }

        [Fact]
        public void PropertyChangeOffersTheAuthorOnlyToTheOwnerAndTheDimensionsAsActiveDimensions()
        {
            // With View and Edit as the owner, the command is enabled and the menu opens with the
            // personnel entry. The two dimensions follow between separators, and the archive flag
            // comes last with no expansion.
            var owner = new PropertyChangeCommand(DocumentOperations.View | DocumentOperations.Edit, isOwner: true);
            Assert.True(owner.Enabled);
            Assert.Equal(new[]
            {
                "Document_Personnel_ID:LoadFromCache", "-",
                "Document_Priority_Dimension_ID:LoadActiveDimension", "Document_Flag_Dimension_ID:LoadActiveDimension", "-",
                "Document_Archive:None",
            }, owner.ChildActionsData.Select(Describe));

            // A non-owner holding only View gets a disabled command, and the personnel entry is
            // left out, so the list starts with the priority dimension.
            var reader = new PropertyChangeCommand(DocumentOperations.View, isOwner: false);
            Assert.False(reader.Enabled);
            Assert.Equal("Document_Priority_Dimension_ID:LoadActiveDimension", Describe(reader.ChildActionsData.First()));
        }

        [Fact]
        public void ViewingAFileCopyIsEnabledForAUserWhoMayOnlyViewTheDocument()
        {
            // View plus ViewData is enough to show a file copy but not to edit.
            var viewOnly = DocumentOperations.View | DocumentOperations.ViewData;

            Assert.True(new ShowFileContentCommand(viewOnly).Enabled);
            Assert.False(new EditCommand(viewOnly).Enabled);
        }
    }
}

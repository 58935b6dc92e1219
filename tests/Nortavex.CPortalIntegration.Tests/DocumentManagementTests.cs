/*
 * Covers three pieces of document handling without a running client. The command factory filters
 * the commands offered for a deleted row and turns commands into form actions. FileObject builds
 * local checkout, copy and temp file names.
 */
using System;
using System.IO;
using System.Linq;
using Nortavex.CPortalIntegration.DocumentManagement;
using Nortavex.CPortalIntegration.DocumentManagement.Commands;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using OblaTec.BW2Browser.Infos;
using Xunit;
using RequestContext = OblaTec.BW2Browser.BusinessObjects.ObjectActions.ObjectActionsRequestContext;

namespace Nortavex.CPortalIntegration.Tests
{
    public class DocumentManagementTests
    {
        [Fact]
        public void DeletedRowOffersOnlyTheRecycleBinActionsAndTheContextMenuOnlyRestore()
        {
            var factory = new DocumentModelCommandsFactory(null);
            // A row marked deleted offers only recycle-bin commands, even though it carries Edit.
            var row = new DocumentCollectionModeltem { IsDeleted = true, Operations = DocumentOperations.Edit };

            // With the context's third flag false, both restore and final delete are offered, in
            // that order; with it true, only restore remains.
            Assert.Equal(new[] { "RestoreFromRecycleBin", "Delete" }, factory.GetCommands(row, new RequestContext(false, false, false)).Select(c => c.Key));
            Assert.Equal(new[] { "RestoreFromRecycleBin" }, factory.GetCommands(row, new RequestContext(false, false, true)).Select(c => c.Key));
        }

        [Fact]
        public void FormActionsMakeGroupsSubmenusAndLeaveOutToolbarOnlyCommands()
        {
            // Four commands go in: a group, an edit command and two separators that differ only in
            // their flag.
            var commands = new BaseCommand[] { new EditCommandGroup(), new EditCommand(DocumentOperations.EditData), new Separator(true), new Separator(false) };

            var actions = new DocumentModelCommandsFactory(null).GetObjectActions(commands);

            // Only three actions come out, so one of the two separators is dropped. The group
            // becomes a submenu structure, and EditData enables the edit action under the key
            // "EditDocument".
            Assert.Equal(3, actions.Count);
            Assert.Equal(ActionInfo.ActionType.MenuStructure, actions[0].Type);
            Assert.Equal(ActionInfo.GroupStructureType.SubStructure, ((IUpdatableActionInfo)actions[0]).GroupStructureType);
            Assert.Equal("EditDocument", actions[1].Key);
            Assert.True(actions[1].Enabled);
            Assert.Equal(ActionInfo.ActionType.Separator, actions[2].Type);
        }

        [Fact]
        public void LocalFileNamesStayInTheDocumentFolderAndUnderThePathLimit()
        {
            var guid = Guid.NewGuid().ToString();
            // This base folder is the one used when no client supplies a document folder.
            var basePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BW2_Documents\\";

            // Without a running client the document folder is the user's own.
            Assert.Equal(basePath + "CheckedOut\\" + guid + "\\Offer.docx", new FileObject(null, "../drafts/Offer.docx", guid).GetLocalCheckoutFileName());
            // A name of ".." leaves just the guid folder, ending in a backslash, so nothing climbs
            // out of the copy folder.
            Assert.Equal(basePath + "Copy\\" + guid + "\\", new FileObject(null, "..", guid).GetLocalCopyFullPath());

            // A temp name is the guid, the given prefix and the file name joined by underscores,
            // placed directly in the copy folder.
            Assert.Equal(basePath + "Copy\\" + guid + "_x_Offer.docx", new FileObject(null, "Offer.docx", guid).GetLocalTempFileName("x"));
            // The name is 250 letters plus ".docx", 255 characters. With the folder and guid
            // prepended the path would pass the limit, so only the prefix and bare name come back.
            var longName = new string('n', 250) + ".docx";
            Assert.Equal("x" + longName, new FileObject(null, longName, guid).GetLocalTempFileName("x"));
        }
    }
}

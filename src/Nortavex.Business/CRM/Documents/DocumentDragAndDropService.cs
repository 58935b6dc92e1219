/*
 * Attaches documents or files dropped onto an open business item. An owner that has backing tables
 * but no ID yet is saved first, so the new attachments have an item to link to. The payload is
 * then read from the event, either as a selection of portal documents or as a file drop. With
 * backing tables, the dropped items become attachments through the document service; without them,
 * portal documents are copied and files become standalone documents owned by the current user.
 * After a Move drop of files, the source files are deleted, and any failure is only logged.
 */
namespace Nortavex.Business.CRM.Documents
{
    using System;
    using System.IO;
    using System.Linq;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Controls;
    using static OblaTec.BW2Browser.Controls.TreeGrid;
    using OblaTec.BW2Browser.Forms;
    using Nortavex.ObjectModel;
    using System.Windows.Forms;

    public class DocumentDragAndDropService : IDocumentDragAndDropService
    {
        public void HandleDocumentDragAndDropEvent(DragDropEvent e, BusinessItem ownerBi)
        {
            // A missing or closed owner is rejected before anything is saved or created.
            if (ownerBi == null || ownerBi.IsClosed)
            {
                throw new ArgumentException("ownerBi");
            }

            // True only when the owner's business object names backing tables; it chooses
            // attachment creation over copying or standalone creation in both branches below.
            var enableAutoSave = !string.IsNullOrEmpty(ownerBi.BusinessObject.Tables);

            // assigns unique number to document attachment (works for new documents)
            if (enableAutoSave && ownerBi.ID == 0)
            {
                try
                {
                    ownerBi.Save();
                }
                catch (OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException ex)
                {
                    // If the save fails for missing data, the exception goes to the item with
                    // false as its second argument. The drop is then abandoned, so nothing is
                    // attached to an unsaved item.
                    ownerBi.HandleDataException(ex, false);

                    return;
                }
            }

            var documentService = ContainerFactory.GetItem<IDocumentService>();
            // Drags of portal documents carry a "PortalDocumentDataObject" entry; without it, the
            // payload is treated as a file drop.
            var documentDataObject = (OblaTec.BW2Browser.PortalDocumentDataObject)e["PortalDocumentDataObject"];

            if (documentDataObject != null)
            {
                if (documentDataObject.PortalGuid != ownerBi.Portal.GUID)
                {
                    // Don't accept Document DnD actions happening in other XMBs. Documents are kept on the XMB-specific DB, so it will not work in another database.
                    return;
                }

                // Each selected entry becomes an ItemUniqueId built from its portal file ID and
                // BOID.
                var documentUids = documentDataObject.SelectedItems
                    .Select(i => new Nortavex.ObjectModel.ItemUniqueId(i.PortalFileId, i.PortalFileBoid)).ToList();

                if (enableAutoSave)
                {
                    documentService.CreateAttachments(ownerBi, documentUids);
                }
                else
                {
                    documentService.CopyDocuments(ownerBi, documentUids);
                }
            }
            else
            {
                var fileDataObject = (IDataObject)e["FilePathDataObject"];

                if (fileDataObject == null)
                {
                    // No file-drop payload either, so the drop is ignored silently.
                    return;
                }

                var fileList = (string[])fileDataObject.GetData(DataFormats.FileDrop);

                if (enableAutoSave)
                {
                    documentService.CreateAttachments(ownerBi, fileList);
                }
                else
                {
                    foreach (var file in fileList)
                    {
                        var fileInfo = new FileInfo(file);
                        // Name is the file name minus its last extension, and Type keeps the dot.
                        // For example, "Report.v2.pdf" gives Name "Report.v2" and Type ".pdf".
                        var param = new CreateDocumentParameters
                        {
                            SourceFileFullPath = fileInfo.FullName,
                            SourceFileDisplayName = fileInfo.Name,
                            Name = fileInfo.Name.Substring(0, fileInfo.Name.Length - fileInfo.Extension.Length),
                            Type = fileInfo.Extension,
                            OwnerId = ContainerFactory.GetItem<OblaTec.BW2Browser.Portal>().User.ID
                        };

                        // Each creation is awaited synchronously in turn, so files are created one
                        // at a time in drop order. A failure stops the loop before any source file
                        // is deleted.
                        documentService.CreateDocumentAsync(param).ConfigureAwait(false).GetAwaiter().GetResult();
                    }
                }

                // Source deletion follows only a Move effect and applies in both branches above;
                // each failed delete is logged and the loop continues.
                if ((DragDropEffects)e["Effect"] == DragDropEffects.Move)
                {
                    // attempting to delete source files
                    foreach (var file in fileList)
                    {
                        try
                        {
                            File.Delete(file);
                        }
                        catch (Exception ex)
                        {
                            ownerBi.Portal.Trace.Log(ex, "Failed to delete source file for Move action", null);
                        }
                    }
                }
            }
        }
    }
}

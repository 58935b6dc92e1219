/*
 * Business item that exports items to a directory when its ExportButton is clicked. The items are
 * listed by GUID in one string property and the directory comes from another. OnCreate adds both
 * properties, OnLayout finds the button in the host and subscribes, and OnHide unsubscribes. The
 * click handler validates the input, throws HotFixExportException on the first problem, then calls
 * Portal.ExportItems and shows a confirmation.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using System;
using System.IO;
using System.Linq;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Tools;

/// <summary>
/// A business item that exports the given items to a directory.
/// </summary>
public class HotFixExportItems : BusinessItem
{
    private const string PropertyNameForExportItemGuids = "ExportItemGuids";
    private const string PropertyNameForExportDirectoryPath = "ExportDirectoryPath";
    private const string ControlNameForExportButton = "ExportButton";

    private Button exportButton;

    protected override void OnCreate()
    {
        base.OnCreate();
        this.Properties.Add(
            PropertyNameForExportItemGuids,
            BusinessProperty.BusinessPropertyDataTypeEnum.tString);
        this.Properties.Add(
            PropertyNameForExportDirectoryPath,
            BusinessProperty.BusinessPropertyDataTypeEnum.tString);
    }

    protected override void OnLayout()
    {
        base.OnLayout();
        // The cast yields null when the control is missing or is not a Button; in that case no
        // handler is attached and OnHide skips removal.
        this.exportButton = this.Host[ControlNameForExportButton] as Button;
        if (this.exportButton is null)
        {
            return;
        }

        this.exportButton.Click += ExportItems;
    }

    protected override void OnHide()
    {
        base.OnHide();
        if (this.exportButton is null)
        {
            return;
        }

        this.exportButton.Click -= ExportItems;
    }

    private void ExportItems(Control sender)
    {
        this.ExecuteAsInteractive<IInteractive>(
            interactive =>
            {
                // The item may have been closed by the time the interactive action runs, so
                // nothing is done then.
                if (this.IsClosed)
                {
                    return;
                }

                // Splits on each newline character with empty entries removed, so both "a\r\nb"
                // and "a\nb" give ["a", "b"].
                var exportItemGuids = this.Properties[PropertyNameForExportItemGuids].ValueAsString?.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                if (exportItemGuids.IsEmpty())
                {
                    throw new HotFixExportException("Export items guids are empty");
                }

                // Every line must parse as a GUID, otherwise nothing is exported.
                if (exportItemGuids.Any(i => !Guid.TryParse(i, out var _)))
                {
                    throw new HotFixExportException("There is an invalid Guid format");
                }

                var exportDirectoryPath = this.Properties[PropertyNameForExportDirectoryPath].ValueAsString;
                if (exportDirectoryPath.IsEmpty())
                {
                    throw new HotFixExportException("Export directory path is empty");
                }

                try
                {
                    // Called only to reject malformed paths; the result is discarded and the
                    // directory's existence is not checked.
                    Path.GetFullPath(exportDirectoryPath);
                }
                catch
                {
                    throw new HotFixExportException("There is an invalid export directory path");
                }

                this.Portal.ExportItems(exportDirectoryPath, exportItemGuids);
                interactive.ShowInformation(new() { Message = "Export has done" });
            }
        );
    }
}

/*
 * Picks up "*.primeref" files, clearing leftovers at start. It parses the file's first line as a
 * business item link, opens that item and invokes its default action.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.ProtocolHandling;

/// <summary>
/// Performs protocol handling using FileSystemWatcher.
/// </summary>
internal class PrimeRefHandlingService(Portal portal) : FilePickupProtocolHandlingService(portal), IPrimeRefHandlingService
{
	protected override bool IsClearOnStart => true;

	protected override string FileExtension => "primeref";

	protected override void PickupFile(IApplicationContext context, string fileName)
	{
		var lines = EMailIntegration.ReadPickupFile(fileName);
		if (lines.IsEmpty())
		{
			// An empty pickup file is ignored, and the base class still deletes it.
			return;
		}

		var link = BusinessItemLink.Parse(lines[0]);
		var economy = this.Portal.OpenItem(link.Id);

		try
		{
			economy.InvokeDefaultAction();
		}
		finally
		{
			// This runs even if the default action throws: an item that the action left invisible
			// is closed rather than kept open unseen.
			if (!economy.Visible)
			{
				economy.Close();
			}
		}
	}
}

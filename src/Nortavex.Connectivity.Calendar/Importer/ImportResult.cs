/*
 * Holds the counts shown after a holiday import: the events queued for creation, and the events
 * left after the parser dropped repeats.
 */
namespace Nortavex.Connectivity.Calendar.Importer
{
	public class ImportResult
	{
		public ImportResult(int importedItems, int itemsInFile)
		{
			ImportedItems = importedItems;
			ItemsInFile = itemsInFile;
		}

		public int ImportedItems { get; private set; }

		public int ItemsInFile { get; private set; }
	}
}

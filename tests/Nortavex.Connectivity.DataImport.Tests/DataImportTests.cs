/*
 * Tests a DataImport run that joins a file reader, a CSV conversion, a gateway and a tracker.
 * RecordingGateway keeps each converted document and raises a create or update event for every
 * item according to the item's c0 key. RecordingTracker records error messages and whether it was
 * closed. The tests cover item counts over several blocks, a gateway failure that must be tracked
 * and rethrown with everything closed, and a reader opened before the import.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Tests
{
#pragma warning disable CS0067 // the gateway raises only the events these imports need
	public class DataImportTests
	{
		/// <summary>Takes each converted document and reports one item per row: created, or updated when its key was seen.</summary>
		private sealed class RecordingGateway : IGateway
		{
			/// <summary>
			/// "Huber" counts as already known, so its row is reported as an update.
			/// </summary>
			private readonly HashSet<string> known = new HashSet<string> { "Huber" };

			public List<XDocument> Imported { get; } = new List<XDocument>();
			public string FailOn { get; set; }

			public event ImportEventHandler OnError;
			public event ImportEventHandler OnAction;
			public event ImportProgressEventHandler OnProgress;
			public event ItemProcessedEventHandler OnCreateItem;
			public event ItemProcessedEventHandler OnUpdateItem;
			public event ItemProcessedEventHandler OnIgnoreItem;
			public event ItemProcessedEventHandler OnMissItem;

			public bool CancelOnError { get; set; }
			public bool ActivationAfterImport { get; set; }
			public bool SingleTransaction { get; set; }
			public bool Canceled { get; set; }
			public int BatchSize { get; set; }
			public ImportOption ImportOption { get; set; }
			public XElement ConfigurationXml => new XElement("Gateway");

			public void Import(XDocument XMLData)
			{
				Imported.Add(XMLData);
				OnAction?.Invoke(this, "Importing");
				OnProgress?.Invoke(50, "Importing");
				foreach (var item in XMLData.Root.Elements("item"))
				{
					var key = (string)item.Attribute("c0");
					var args = new ItemImportEventArgs("", new[] { key });
					// The failure is thrown before any event, so the failing item counts neither
					// as created nor as updated.
					if (key == FailOn)
						throw new InvalidOperationException("Gateway failed on " + key);
					if (known.Contains(key))
						OnUpdateItem?.Invoke(this, args);
					else
						OnCreateItem?.Invoke(this, args);
					// Every key seen becomes known, so a later row with the same key would be an
					// update.
					known.Add(key);
				}
			}
		}

		private sealed class RecordingTracker : Tracker
		{
			public RecordingTracker(DataImportConfig config) : base(null, config) { }

			public List<string> Errors { get; } = new List<string>();
			public bool Closed { get; private set; }

			public override void AddError(object sender, string msg)
			{
				// Calls the base first so the tracker's own error handling still runs.
				base.AddError(sender, msg);
				Errors.Add(msg);
			}

			/// <summary>
			/// Only records the close; the base Close is not called.
			/// </summary>
			public override void Close() => Closed = true;
		}

		[Fact]
		public void Import_reads_converts_and_hands_every_block_to_the_gateway_counting_items()
		{
			using (var files = new ImportFiles())
			{
				var path = files.Write("accounts.csv", "Name;City\nMuster;Bern\nHuber;Chur\nMeier;Basel\n");
				// BlockSize 2 over three rows gives two documents. Muster and Meier are created
				// and Huber is updated, so the counts are 2 and 1.
				var config = ImportFiles.Config(path, new[] { new XElement("BlockSize", 2) });
				var gateway = new RecordingGateway();
				var tracker = new RecordingTracker(config);
				var progress = new List<string>();
				var import = new DataImport(null, config, gateway, new CSVConversion(config), new TextFileReader(config), tracker);
				import.OnImportProgress += (value, message) => progress.Add(message);

				import.Import();

				Assert.Equal(2, gateway.Imported.Count);
				Assert.Equal(2, import.CreatedItems);
				Assert.Equal(1, import.UpdatedItems);
				Assert.Empty(tracker.Errors);
				Assert.True(tracker.Closed);
				// The gateway's progress message must reach the import's OnImportProgress event.
				Assert.Contains("Importing", progress);
			}
		}

		[Fact]
		public void Gateway_failure_is_tracked_and_rethrown_and_the_file_closed()
		{
			using (var files = new ImportFiles())
			{
				var path = files.Write("accounts.csv", "Name;City\nMuster;Bern\n");
				var config = ImportFiles.Config(path);
				var tracker = new RecordingTracker(config);
				var reader = new TextFileReader(config);
				var import = new DataImport(null, config, new RecordingGateway { FailOn = "Muster" }, new CSVConversion(config), reader, tracker);

				var error = Assert.Throws<InvalidOperationException>(() => import.Import());

				// Exactly the thrown message is tracked, once, and both the reader and the tracker
				// end up closed despite the failure.
				Assert.Equal(new[] { error.Message }, tracker.Errors);
				Assert.False(reader.Opened);
				Assert.True(tracker.Closed);
			}
		}

		[Fact]
		public void Import_refuses_a_reader_it_does_not_open_itself()
		{
			using (var files = new ImportFiles())
			{
				var config = ImportFiles.Config(files.Write("a.csv", "A\n1\n"));
				var reader = new TextFileReader(config);
				// Opened by the test itself; Import must refuse it with the message below.
				reader.Open();
				using (reader)
				{
					var import = new DataImport(null, config, new RecordingGateway(), new CSVConversion(config), reader, new RecordingTracker(config));

					var error = Assert.Throws<InvalidOperationException>(() => import.Import());
					Assert.Equal("Data import needs to control its' reader", error.Message);
				}
			}
		}
	}
}

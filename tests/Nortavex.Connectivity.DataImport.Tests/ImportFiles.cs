/*
 * Gives each test its own uniquely named temporary folder and removes it on Dispose. Config builds
 * an import config for a UTF-8 file reader with a CSV conversion and the Accounts gateway;
 * optional elements are appended inside the reader and conversion sections.
 */
using System;
using System.IO;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport.Tests
{
	/// <summary>A temporary folder per test and the import configuration that reads from it.</summary>
	public sealed class ImportFiles : IDisposable
	{
		public ImportFiles()
		{
			// A GUID in "N" format, without dashes, keeps the folders of different tests apart.
			Folder = Path.Combine(Path.GetTempPath(), "dataimport-tests-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(Folder);
		}

		public string Folder { get; }

		public string Write(string name, string content)
		{
			var path = Path.Combine(Folder, name);
			File.WriteAllText(path, content);
			return path;
		}

		/// <summary>
		/// A null array adds nothing to the XElement, so only the base settings apply.
		/// </summary>
		public static DataImportConfig Config(string path, XElement[] reader = null, XElement[] conversion = null, bool singleTransaction = false)
		{
			return new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("SingleTransaction", singleTransaction),
				new XElement("Gateway", new XAttribute("name", "Accounts")),
				new XElement("Reader", new XAttribute("name", "File"), new XElement("Path", path), new XElement("Encoding", "utf-8"), reader),
				new XElement("Conversion", new XAttribute("name", "Csv"), conversion)));
		}

		public void Dispose()
		{
			// An IOException during deletion is ignored; any other exception still propagates.
			try { Directory.Delete(Folder, true); } catch (IOException) { }
		}
	}
}

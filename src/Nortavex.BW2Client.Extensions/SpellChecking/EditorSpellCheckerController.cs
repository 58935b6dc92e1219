/*
 * Supplies spell checker data. The available cultures come from zip files under the application's
 * Common\Dict folder. The current culture comes from a registry entry. Dictionary and grammar
 * bytes come from a chosen zip, and the user's custom words come from the database, where new
 * words can also be added. The zip folder is scanned once, lazily and thread-safely, and that
 * culture-to-file map is shared by GetCultureCodes and GetDictionaryData.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.SpellChecking;

internal class EditorSpellCheckerController : IEditorSpellCheckerController
{
	/// <summary>
	/// These GUIDs identify the language registry entry and the global and personal word business
	/// objects used by the query and by AddWord.
	/// </summary>
	private const string CurrentLanguageRegistryEntryGuid = "842fa5d6-ff8a-43b3-9ee3-cf8fb7549f14";
	private const string WordPersonnelGUID = "cba125eb-5416-4498-b70e-423595c80ed0";
	private const string WordGlobalGUID = "c2e79c5e-a5fb-4a10-a032-ea5f16ee47c7";

	private readonly Portal portal;
	private readonly string dictionaryPath;
	private readonly Lazy<IDictionary<string, string>> cultureCodesLazy;

	/// <summary>
	/// Maps lowercase registry language codes to culture names; codes not listed fall back to the
	/// current UI culture.
	/// </summary>
	private readonly IDictionary<string, string> mapLanguageCultureCodes = new Dictionary<string, string>
	                                                                       {
		                                                                       { "en-uk", "en-GB" },
		                                                                       { "en-us", "en-US" },
		                                                                       { "de-de", "de-DE" },
		                                                                       { "de-ch", "de-CH" },
		                                                                       { "fr-fr", "fr-FR" },
		                                                                       { "it-it", "it-IT" }
	                                                                       };

	public EditorSpellCheckerController(Portal portal)
	{
		this.portal = portal;
		this.dictionaryPath = Path.Combine(portal.Application.StartupPath, "Common\\Dict");
		// The lazy value is thread-safe, so concurrent first calls scan the folder only once. An
		// exception thrown by the scan is cached and rethrown on each later access.
		this.cultureCodesLazy = new Lazy<IDictionary<string, string>>(this.GetAvailableDictionaryCultureCodes, true);
	}

	public async Task<HashSet<string>> GetCultureCodes()
	{
		// The first call runs the folder scan synchronously before the completed task is returned.
		return await Task.FromResult(this.cultureCodesLazy.Value.Keys.ToHashSet()).ConfigureAwait(true);
	}

	public string GetCurrentCultureCode()
	{
		var cultureName = this.portal.RegistryEntryItemText(CurrentLanguageRegistryEntryGuid, "[{SpellCheckerDictionary_LanguageCode}]");
		if (cultureName.IsEmpty())
		{
			return CultureInfo.CurrentUICulture.Name;
		}

		// For example, "EN-US" lowercases to "en-us" and maps to "en-US", while "es-es" is
		// unmapped and returns the current UI culture.
		return !this.mapLanguageCultureCodes.TryGetValue(cultureName.ToLower(CultureInfo.InvariantCulture), out var cultureCode) ? CultureInfo.CurrentUICulture.Name : cultureCode;
	}

	public async Task<SpellCheckerDictionaryData> GetDictionaryData(string cultureCode)
	{
		return await Task.Run(async () =>
		{
			if (cultureCode.IsEmpty())
			{
				return new SpellCheckerDictionaryData { Dictionary = Array.Empty<byte>(), Grammar = Array.Empty<byte>(), };
			}

			// The lookup uses the default comparer, so the code must match the zip file name's
			// case exactly, for example "de-DE".
			if (!this.cultureCodesLazy.Value.TryGetValue(cultureCode, out var dictionaryFileName))
			{
				return new SpellCheckerDictionaryData { Dictionary = Array.Empty<byte>(), Grammar = Array.Empty<byte>(), };
			}

			var result = new SpellCheckerDictionaryData();
			using var zipArchive = ZipFile.OpenRead(dictionaryFileName);

			// The first entry ending in ".dic" is used. First throws if the zip has none, and the
			// same holds for ".aff" below.
			var entry = zipArchive.Entries.First(i => i.FullName.EndsWith(".dic"));
			var content = await this.ExtractToBytes(entry).ConfigureAwait(true);
			result.Dictionary = content;

			entry = zipArchive.Entries.First(i => i.FullName.EndsWith(".aff"));
			content = await this.ExtractToBytes(entry).ConfigureAwait(true);
			result.Grammar = content;

			return result;
		});
	}

	public async Task<ICollection> GetSpellCheckerWords()
	{
		// Keeps words whose user id is null or equals the current user, limited to the global and
		// personal word objects; the ids are inlined into the SQL text.
		string sqlScript =
			$@"
SELECT 
    SpellCheckerWord_Word
FROM tbw2SpellCheckerWords
WHERE
    ISNULL(SpellCheckerWord_User_ID, {this.portal.User.ID}) = {this.portal.User.ID} AND
    SpellCheckerWord_BOID IN ({this.portal.GetItemIDbyGUID(WordGlobalGUID)}, {this.portal.GetItemIDbyGUID(WordPersonnelGUID)})";

		OblaTec.BW2Browser.Tools.Table resultSetTable = await this.portal.GetTableAsync(sqlScript).ConfigureAwait(true);
		return DataTableProviderHelper.GetTableRows(resultSetTable).Select(r => r["SpellCheckerWord_Word"].ToString()).ToList();
	}

	public async Task AddWord(IInteractive interactive, string value, bool isGlobal)
	{
		await Task.Run(() =>
		{
			using (DBScript dbScript = this.portal.CreateDBScript())
			{
				dbScript.AddBeginTransaction();
				// Commit-on-execute makes dbScript.Execute commit the transaction begun just
				// above.
				dbScript.AddCommitAllTransactionsOnExecute();

				var wordBusinessObjectGuid = WordGlobalGUID;
				// Global words are saved with user id 0; personal words use the current user's id
				// and the personal word object.
				long userId = 0;

				if (!isGlobal)
				{
					wordBusinessObjectGuid = WordPersonnelGUID;
					userId = this.portal.User.ID;
				}

				var word = this.portal.CreateItem(wordBusinessObjectGuid, false);

				word.Properties["SpellCheckerWord_User_ID"].ManagedValue = userId;
				word.Properties["SpellCheckerWord_Word"].ManagedValue = value;

				// Saving only queues the insert into the script; nothing reaches the database
				// until Execute.
				word.SaveAndCloseToDBScript(dbScript, false);

				dbScript.Execute();
			}
		});
	}

	private IDictionary<string, string> GetAvailableDictionaryCultureCodes()
	{
		// "de-DE.zip" yields the key "de-DE". File names that CultureInfo rejects are skipped
		// silently.
		string[] dictionaryFilenames = Directory.GetFiles(this.dictionaryPath, "*.zip");

		var dictionaries = new Dictionary<string, string>();
		foreach (string dictionaryFilename in dictionaryFilenames)
		{
			string cultureencName = Path.GetFileNameWithoutExtension(dictionaryFilename);
			try
			{
				_ = new CultureInfo(cultureencName);
				dictionaries.Add(cultureencName, dictionaryFilename);
			}
			catch
			{
			}
		}

		return dictionaries;
	}

	private async Task<byte[]> ExtractToBytes(ZipArchiveEntry entry)
	{
		// The whole entry is copied into memory and returned as a byte array.
		using var stream = entry.Open();
		using var memoryStream = new MemoryStream();
		await stream.CopyToAsync(memoryStream);
		return memoryStream.ToArray();
	}
}

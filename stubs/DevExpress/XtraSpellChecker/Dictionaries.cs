// Stand-in for DevExpress (no registry serves it): spell checker dictionaries: a custom word list,
// and Hunspell dictionaries (.dic word list with affix flags, .aff prefix and suffix rules).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace DevExpress.XtraSpellChecker
{
	public interface ISpellCheckerDictionary
	{
		CultureInfo Culture { get; set; }

		/// <summary>Whether the word is spelled as the dictionary knows it.</summary>
		bool Contains(string word);

		/// <summary>The words the dictionary can offer as suggestions.</summary>
		IEnumerable<string> Words { get; }
	}

	public class SpellCheckerCustomDictionary : ISpellCheckerDictionary
	{
		private readonly HashSet<string> words = new HashSet<string>(StringComparer.CurrentCultureIgnoreCase);

		public CultureInfo Culture { get; set; } = CultureInfo.InvariantCulture;

		public IEnumerable<string> Words => words;

		public bool Contains(string word) => words.Contains(word);

		public void AddWord(string word)
		{
			if (!string.IsNullOrWhiteSpace(word))
				words.Add(word.Trim());
		}

		public void AddWords(System.Collections.IEnumerable list)
		{
			foreach (var word in list)
				AddWord(word as string);
		}
	}

	public class HunspellDictionary : ISpellCheckerDictionary
	{
		private class Affix
		{
			public bool Prefix, Cross;
			public string Strip, Add;
			public Regex Condition;
		}

		private readonly Dictionary<string, List<string>> stems = new Dictionary<string, List<string>>();
		private readonly Dictionary<string, List<Affix>> affixes = new Dictionary<string, List<Affix>>();
		private string flagType = "char";

		public CultureInfo Culture { get; set; } = CultureInfo.InvariantCulture;
		public string DictionaryPath { get; set; }
		public string GrammarPath { get; set; }

		public IEnumerable<string> Words => stems.Keys;

		public void Load()
		{
			using (var dictionary = File.OpenRead(DictionaryPath))
			using (var grammar = File.OpenRead(GrammarPath))
				LoadFromStream(dictionary, grammar);
		}

		public void LoadFromStream(Stream dictionaryStream, Stream grammarStream)
		{
			var encoding = ReadAffixes(ReadAll(grammarStream));
			var lines = encoding.GetString(ReadAll(dictionaryStream)).Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
			for (int i = 1; i < lines.Length; i++)
			{
				string line = lines[i].Trim();
				int tab = line.IndexOf('\t');
				if (tab >= 0) line = line.Substring(0, tab);
				int slash = line.IndexOf('/');
				string word = slash >= 0 ? line.Substring(0, slash) : line;
				var flags = slash >= 0 ? Flags(line.Substring(slash + 1)) : new List<string>();
				if (word.Length == 0)
					continue;
				if (stems.TryGetValue(word, out var existing))
					existing.AddRange(flags);
				else
					stems[word] = flags;
			}
		}

		private static byte[] ReadAll(Stream stream)
		{
			var ms = new MemoryStream();
			stream.CopyTo(ms);
			return ms.ToArray();
		}

		private List<string> Flags(string text)
		{
			text = text.Trim();
			if (flagType == "long")
				return Enumerable.Range(0, text.Length / 2).Select(i => text.Substring(i * 2, 2)).ToList();
			if (flagType == "num")
				return text.Split(',').Select(f => f.Trim()).ToList();
			return text.Select(c => c.ToString()).ToList();
		}

		private Encoding ReadAffixes(byte[] bytes)
		{
			var encoding = Encoding.UTF8;
			var set = Regex.Match(Encoding.ASCII.GetString(bytes), @"^SET\s+(\S+)", RegexOptions.Multiline);
			if (set.Success)
			{
				try { encoding = Encoding.GetEncoding(set.Groups[1].Value.Trim()); } catch (ArgumentException) { }
			}
			foreach (var raw in encoding.GetString(bytes).Split('\n'))
			{
				var parts = raw.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
				if (parts.Length >= 2 && parts[0] == "FLAG")
					flagType = parts[1].ToLowerInvariant() == "utf-8" ? "char" : parts[1].ToLowerInvariant();
				if (parts.Length < 4 || (parts[0] != "PFX" && parts[0] != "SFX"))
					continue;
				string flag = parts[1];
				if (!affixes.TryGetValue(flag, out var rules))
				{
					// The header line: PFX flag cross count.
					affixes[flag] = new List<Affix>();
					crossOf[flag] = parts[2] == "Y";
					continue;
				}
				bool prefix = parts[0] == "PFX";
				string strip = parts[2] == "0" ? string.Empty : parts[2];
				// Continuation flags after the slash are dropped, so the second-level affixes that
				// the Hunspell format allows on an affixed form are never matched. Contains joins
				// at most one prefix and one suffix, through the cross flag.
				string add = parts[3] == "0" ? string.Empty : parts[3].Split('/')[0];
				string condition = parts.Length > 4 ? parts[4] : ".";
				rules.Add(new Affix
				{
					Prefix = prefix,
					Cross = crossOf[flag],
					Strip = strip,
					Add = add,
					Condition = new Regex(prefix ? "^" + condition : condition + "$")
				});
			}
			return encoding;
		}

		private readonly Dictionary<string, bool> crossOf = new Dictionary<string, bool>();

		private bool IsStem(string word, string flag, Affix affix) =>
			stems.TryGetValue(word, out var flags) && flags.Contains(flag) && affix.Condition.IsMatch(word);

		/// <summary>The word, a stem with one suffix, one prefix, or both (where the rules allow).</summary>
		public bool Contains(string word)
		{
			if (stems.ContainsKey(word) || (word.Length > 0 && char.IsUpper(word[0]) && stems.ContainsKey(word.ToLower(Culture))))
				return true;
			foreach (var pair in affixes)
				foreach (var affix in pair.Value)
				{
					string stem = Remove(word, affix);
					if (stem == null)
						continue;
					if (IsStem(stem, pair.Key, affix))
						return true;
					if (!affix.Cross)
						continue;
					foreach (var other in affixes)
						foreach (var second in other.Value.Where(a => a.Prefix != affix.Prefix && a.Cross))
						{
							string root = Remove(stem, second);
							if (root != null && IsStem(root, other.Key, second) && stems[root].Contains(pair.Key))
								return true;
						}
				}
			return false;
		}

		private static string Remove(string word, Affix affix)
		{
			if (affix.Prefix)
				return word.StartsWith(affix.Add, StringComparison.Ordinal) && word.Length > affix.Add.Length ? affix.Strip + word.Substring(affix.Add.Length) : null;
			return word.EndsWith(affix.Add, StringComparison.Ordinal) && word.Length > affix.Add.Length ? word.Substring(0, word.Length - affix.Add.Length) + affix.Strip : null;
		}
	}
}

// Stand-in for DevExpress (no registry serves it): a spell checker over its dictionaries: a word is
// misspelled when no dictionary of the checker's culture (or of the invariant culture) knows it and
// it is not on the ignore list; suggestions are the dictionary words at the smallest edit distance.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevExpress.XtraSpellChecker
{
	public enum SpellCheckMode { OnDemand, AsYouType }

	public interface ISpellChecker
	{
		CultureInfo Culture { get; set; }
		bool IsMisspelledWord(string word, CultureInfo culture);
	}

	public class CheckAsYouTypeOptions
	{
		public bool ShowSpellCheckForm { get; set; } = true;
	}

	public class SuggestionBase
	{
		public SuggestionBase(string suggestion, int distance)
		{
			Suggestion = suggestion;
			Distance = distance;
		}

		public string Suggestion { get; }
		public int Distance { get; }
	}

	public class IgnoreList
	{
		private readonly HashSet<string> words = new HashSet<string>(StringComparer.CurrentCultureIgnoreCase);

		public void Add(string word) => words.Add(word);
		public bool Contains(string word) => words.Contains(word);
	}

	/// <summary>Adds words to the checker's custom dictionaries.</summary>
	public class DictionaryHelper
	{
		private readonly SpellChecker checker;

		internal DictionaryHelper(SpellChecker checker)
		{
			this.checker = checker;
		}

		public void AddWord(string word)
		{
			var custom = checker.Dictionaries.OfType<SpellCheckerCustomDictionary>().FirstOrDefault();
			if (custom == null)
			{
				custom = new SpellCheckerCustomDictionary { Culture = checker.Culture };
				checker.Dictionaries.Add(custom);
			}
			custom.AddWord(word);
		}
	}

	public class SpellChecker : Component, ISpellChecker
	{
		private readonly Dictionary<Control, bool> canCheck = new Dictionary<Control, bool>();

		public SpellChecker()
		{
			DictionaryHelper = new DictionaryHelper(this);
		}

		public CultureInfo Culture { get; set; } = CultureInfo.CurrentCulture;
		public SpellCheckMode SpellCheckMode { get; set; }
		public CheckAsYouTypeOptions CheckAsYouTypeOptions { get; } = new CheckAsYouTypeOptions();
		public List<ISpellCheckerDictionary> Dictionaries { get; } = new List<ISpellCheckerDictionary>();
		public IgnoreList IgnoreList { get; } = new IgnoreList();
		public DictionaryHelper DictionaryHelper { get; }

		private IEnumerable<ISpellCheckerDictionary> For(CultureInfo culture) =>
			Dictionaries.Where(d => d.Culture == null || d.Culture.Equals(culture) || d.Culture.Equals(CultureInfo.InvariantCulture));

		public bool IsMisspelledWord(string word, CultureInfo culture)
		{
			if (string.IsNullOrEmpty(word) || IgnoreList.Contains(word) || !word.Any(char.IsLetter) || word.Any(char.IsDigit))
				return false;
			var dictionaries = For(culture).ToList();
			return dictionaries.Count > 0 && !dictionaries.Any(d => d.Contains(word));
		}

		public IEnumerable<SuggestionBase> GetSuggestions(string word)
		{
			if (string.IsNullOrEmpty(word))
				return Enumerable.Empty<SuggestionBase>();
			int limit = word.Length <= 4 ? 1 : 2;
			var found = new List<SuggestionBase>();
			foreach (var candidate in For(Culture).SelectMany(d => d.Words).Distinct())
			{
				if (Math.Abs(candidate.Length - word.Length) > limit)
					continue;
				int distance = Distance(word.ToLower(Culture), candidate.ToLower(Culture), limit);
				if (distance <= limit)
					found.Add(new SuggestionBase(char.IsUpper(word[0]) && candidate.Length > 0 ? char.ToUpper(candidate[0], Culture) + candidate.Substring(1) : candidate, distance));
			}
			return found.OrderBy(s => s.Distance).ThenBy(s => s.Suggestion, StringComparer.CurrentCulture).ToList();
		}

		/// <summary>The Damerau-Levenshtein distance (adjacent swaps count one), or limit + 1 when larger.</summary>
		private static int Distance(string a, string b, int limit)
		{
			var d = new int[a.Length + 1, b.Length + 1];
			for (int i = 0; i <= a.Length; i++) d[i, 0] = i;
			for (int j = 0; j <= b.Length; j++) d[0, j] = j;
			for (int i = 1; i <= a.Length; i++)
			{
				int rowMin = int.MaxValue;
				for (int j = 1; j <= b.Length; j++)
				{
					int cost = a[i - 1] == b[j - 1] ? 0 : 1;
					d[i, j] = Math.Min(Math.Min(d[i - 1, j] + 1, d[i, j - 1] + 1), d[i - 1, j - 1] + cost);
					if (i > 1 && j > 1 && a[i - 1] == b[j - 2] && a[i - 2] == b[j - 1])
						d[i, j] = Math.Min(d[i, j], d[i - 2, j - 2] + 1);
					rowMin = Math.Min(rowMin, d[i, j]);
				}
				if (rowMin > limit)
					return limit + 1;
			}
			return d[a.Length, b.Length];
		}

		/// <summary>The misspelled words of a text: their start and length.</summary>
		private IList<Tuple<int, int>> FindMisspelledWords(string text)
		{
			var result = new List<Tuple<int, int>>();
			foreach (Match m in Regex.Matches(text ?? string.Empty, @"[\p{L}\p{M}'’-]+"))
			{
				string word = m.Value.Trim('\'', '’', '-');
				if (IsMisspelledWord(word, Culture))
					result.Add(Tuple.Create(m.Index + m.Value.IndexOf(word, StringComparison.Ordinal), word.Length));
			}
			return result;
		}

		/// <summary>
		/// The misspelled words (start and length) of the control's text, none when the control is
		/// not checked. This stand-in does not mark them on screen.
		/// </summary>
		public IList<Tuple<int, int>> Check(Control control)
		{
			if (control == null || !CanCheck(control))
				return new List<Tuple<int, int>>();
			string text = (control as XtraRichEdit.RichEditControl)?.Text ?? control.Text;
			return FindMisspelledWords(text);
		}

		public bool CanCheck(Control control) => GetCanCheckText(control);

		public bool GetCanCheckText(Control control) => !canCheck.TryGetValue(control, out bool value) || value;

		public void SetCanCheckText(Control control, bool value) => canCheck[control] = value;

		/// <summary>Whether the checker's own menu shows for the control; this stand-in has no menu of its own.</summary>
		public void SetShowSpellCheckMenu(Control control, bool value)
		{
		}
	}
}

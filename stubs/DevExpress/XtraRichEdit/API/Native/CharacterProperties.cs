// Stand-in for DevExpress (no registry serves it): the character formatting of a range, of the
// document defaults or of a list level. A value read is null where the characters differ; a null
// value written changes nothing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	/// <summary>
	/// Offers only a subset of DevExpress's character properties, and each one reads or writes the
	/// formats returned by the delegate given to the constructor.
	/// </summary>
	public class CharacterProperties
	{
		private readonly Func<IList<CharFmt>> formats;
		private readonly Action changed;

		internal CharacterProperties(Func<IList<CharFmt>> formats, Action changed)
		{
			this.formats = formats;
			this.changed = changed;
		}

		private T Get<T>(Func<CharFmt, T> read)
		{
			var all = formats();
			if (all.Count == 0)
				return default(T);
			var first = read(all[0]);
			return all.All(f => Equals(read(f), first)) ? first : default(T);
		}

		private void Set(bool hasValue, Action<CharFmt> write)
		{
			if (!hasValue)
				return;
			foreach (var f in formats())
				write(f);
			changed?.Invoke();
		}

		public string FontName { get => Get(f => f.FontName); set => Set(value != null, f => f.FontName = value); }
		public float? FontSize { get => Get(f => f.FontSize); set => Set(value.HasValue, f => f.FontSize = value); }
		public bool? Bold { get => Get(f => f.Bold); set => Set(value.HasValue, f => f.Bold = value); }
		public bool? Italic { get => Get(f => f.Italic); set => Set(value.HasValue, f => f.Italic = value); }
		public bool? Hidden { get => Get(f => f.Hidden); set => Set(value.HasValue, f => f.Hidden = value); }
		public bool? AllCaps { get => Get(f => f.AllCaps); set => Set(value.HasValue, f => f.AllCaps = value); }
		public bool? NoProof { get => Get(f => f.NoProof); set => Set(value.HasValue, f => f.NoProof = value); }
		public bool? Subscript { get => Get(f => f.Subscript); set => Set(value.HasValue, f => { f.Subscript = value; if (value == true) f.Superscript = false; }); }
		public bool? Superscript { get => Get(f => f.Superscript); set => Set(value.HasValue, f => { f.Superscript = value; if (value == true) f.Subscript = false; }); }
		public UnderlineType? Underline { get => Get(f => f.Underline); set => Set(value.HasValue, f => f.Underline = value); }
		public StrikeoutType? Strikeout { get => Get(f => f.Strikeout); set => Set(value.HasValue, f => f.Strikeout = value); }
		public Color? ForeColor { get => Get(f => f.ForeColor); set => Set(value.HasValue, f => f.ForeColor = value); }
		public Color? BackColor { get => Get(f => f.BackColor); set => Set(value.HasValue, f => f.BackColor = value); }
		public Color? UnderlineColor { get => Get(f => f.UnderlineColor); set => Set(value.HasValue, f => f.UnderlineColor = value); }
		public XtraRichEdit.Model.LangInfo? Language { get => Get(f => f.Language); set => Set(value.HasValue, f => f.Language = value); }
		public CharacterStyle Style { get => Get(f => f.Style); set => Set(value != null, f => f.Style = value); }

		/// <summary>Drops the direct formatting, so the characters take the document defaults.</summary>
		public void Reset()
		{
			var all = formats();
			foreach (var f in all)
			{
				f.FontName = null; f.FontSize = null; f.Bold = f.Italic = f.Hidden = f.AllCaps = f.NoProof = f.Subscript = f.Superscript = null;
				f.Underline = null; f.Strikeout = null; f.ForeColor = f.BackColor = f.UnderlineColor = null; f.Language = null; f.Style = null;
			}
			changed?.Invoke();
		}
	}

	/// <summary>A character style (its name).</summary>
	public class CharacterStyle
	{
		/// <summary>
		/// Only a name is kept here, unlike DevExpress's CharacterStyle, which also carries its own
		/// formatting and a parent style.
		/// </summary>
		public string Name { get; set; }
	}
}

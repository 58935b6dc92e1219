// Stand-in for DevExpress (no registry serves it): the paragraph formatting of the paragraphs of a
// range or of the document defaults. A value read is null where the paragraphs differ; a null
// value written changes nothing. Indents are in document units (1/300 inch).
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class ParagraphProperties
	{
		private readonly Func<IList<ParaFmt>> formats;
		private readonly Action changed;

		internal ParagraphProperties(Func<IList<ParaFmt>> formats, Action changed)
		{
			this.formats = formats;
			this.changed = changed;
		}

		private T Get<T>(Func<ParaFmt, T> read)
		{
			var all = formats();
			if (all.Count == 0)
				return default(T);
			var first = read(all[0]);
			return all.All(f => Equals(read(f), first)) ? first : default(T);
		}

		private void Set(bool hasValue, Action<ParaFmt> write)
		{
			if (!hasValue)
				return;
			foreach (var f in formats())
				write(f);
			changed?.Invoke();
		}

		public ParagraphAlignment? Alignment { get => Get(f => f.Alignment); set => Set(value.HasValue, f => f.Alignment = value); }
		public float? LeftIndent { get => Get(f => f.LeftIndent); set => Set(value.HasValue, f => f.LeftIndent = value); }
		public float? RightIndent { get => Get(f => f.RightIndent); set => Set(value.HasValue, f => f.RightIndent = value); }
		public float? FirstLineIndent { get => Get(f => f.FirstLineIndent); set => Set(value.HasValue, f => f.FirstLineIndent = value); }
		public bool? SuppressHyphenation { get => Get(f => f.SuppressHyphenation); set => Set(value.HasValue, f => f.SuppressHyphenation = value); }

		/// <summary>Copies the values that the other properties hold.</summary>
		public void Assign(ParagraphProperties source)
		{
			foreach (var f in formats())
			{
				f.Alignment = source.Alignment;
				f.LeftIndent = source.LeftIndent;
				f.RightIndent = source.RightIndent;
				f.FirstLineIndent = source.FirstLineIndent;
				f.SuppressHyphenation = source.SuppressHyphenation;
			}
			changed?.Invoke();
		}
	}
}

// Stand-in for DevExpress (no registry serves it): the numbering lists of a document. Each list has
// one abstract list of the same index; only the first level is used.
using System.Collections.Generic;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class ListLevel
	{
		private readonly ListData data;

		internal ListLevel(ListData data)
		{
			this.data = data;
			CharacterProperties = new CharacterProperties(() => new List<CharFmt> { Font }, () => data.FontName = Font.FontName);
			Font.FontName = data.FontName;
		}

		private CharFmt Font { get; } = new CharFmt();

		public NumberingFormat NumberingFormat { get => data.Format; set => data.Format = value; }
		public int Start { get => data.Start; set => data.Start = value; }
		public string DisplayFormatString { get => data.Display; set => data.Display = value; }
		public CharacterProperties CharacterProperties { get; }
	}

	public class ListLevelCollection
	{
		private readonly ListData data;

		internal ListLevelCollection(ListData data)
		{
			this.data = data;
		}

		public ListLevel this[int index] => new ListLevel(data);
	}

	public class AbstractNumberingList
	{
		private readonly ListData data;

		internal AbstractNumberingList(ListData data, int index)
		{
			this.data = data;
			Index = index;
			Levels = new ListLevelCollection(data);
		}

		public int Index { get; }
		public NumberingType NumberingType { get; set; } = NumberingType.Simple;
		public ListLevelCollection Levels { get; }
	}

	public class NumberingList
	{
		internal NumberingList(ListData data, int index)
		{
			AbstractNumberingListIndex = index;
			Index = index;
			Levels = new ListLevelCollection(data);
		}

		public int Index { get; }
		public int AbstractNumberingListIndex { get; }
		public ListLevelCollection Levels { get; }
	}

	public class AbstractNumberingListCollection
	{
		private readonly NativeDocument document;

		internal AbstractNumberingListCollection(NativeDocument document)
		{
			this.document = document;
		}

		public int Count => document.Model.Lists.Count;
		public AbstractNumberingList this[int index] => new AbstractNumberingList(document.Model.Lists[index], index);

		public AbstractNumberingList Add()
		{
			document.Model.Lists.Add(new ListData());
			return this[Count - 1];
		}
	}

	public class NumberingListCollection
	{
		private readonly NativeDocument document;

		internal NumberingListCollection(NativeDocument document)
		{
			this.document = document;
		}

		public int Count => document.Model.Lists.Count;
		public NumberingList this[int index] => new NumberingList(document.Model.Lists[index], index);

		/// <summary>The list that uses the abstract list of that index.</summary>
		public NumberingList Add(int abstractNumberingListIndex) => this[abstractNumberingListIndex];
	}

	/// <summary>The page of a section (its size, in document units); kept as set, the control wraps the text at its own width.</summary>
	public class SectionPage
	{
		public float Width { get; set; } = 2550;
		public float Height { get; set; } = 3300;
	}

	public class Section
	{
		public SectionPage Page { get; } = new SectionPage();
	}

	/// <summary>The document has one section.</summary>
	public class SectionCollection
	{
		private readonly Section section = new Section();

		public Section this[int index] => index == 0 ? section : throw new System.ArgumentOutOfRangeException(nameof(index));
	}
}

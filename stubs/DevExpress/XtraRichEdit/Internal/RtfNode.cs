// Stand-in for DevExpress (no registry serves it): a piece of RTF source: a group or a token,
// keeping its exact source text.
using System.Collections.Generic;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class RtfNode
	{
		public RtfNodeKind Kind;
		/// <summary>Source text of a token (the control word with its delimiter space).</summary>
		public string Raw;
		/// <summary>Control word name without backslash.</summary>
		public string Word;
		public int? Parameter;
		public List<RtfNode> Children;

		public bool IsWord(string word) => Kind == RtfNodeKind.ControlWord && Word == word;

		/// <summary>The first control word of a group, skipping \*.</summary>
		public string Destination
		{
			get
			{
				if (Kind != RtfNodeKind.Group)
					return null;
				foreach (var child in Children)
				{
					if (child.Kind == RtfNodeKind.ControlSymbol && child.Raw == "\\*")
						continue;
					return child.Kind == RtfNodeKind.ControlWord ? child.Word : null;
				}
				return null;
			}
		}
	}
}

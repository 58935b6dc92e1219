// Stand-in for DevExpress (no registry serves it): an RTF document kept as its source; fields are
// found and merged in the source, so all other formatting stays as written.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class RtfContent : WordContent
	{
		public static readonly Encoding FileEncoding = Encoding.GetEncoding("ISO-8859-1");
		private static readonly Encoding AnsiEncoding = Encoding.GetEncoding(1252);

		// Destinations that belong to the header or are never shown.
		private static readonly HashSet<string> HeaderDestinations = new HashSet<string>
		{
			"fonttbl", "colortbl", "stylesheet", "info", "listtable", "listoverridetable", "rsidtbl",
			"generator", "xmlnstbl", "mmathPr", "themedata", "colorschememapping", "latentstyles",
			"datastore", "defchp", "defpap", "filetbl", "revtbl", "userprops", "pgdsctbl", "wgrffmtfilter"
		};

		private static readonly HashSet<string> HiddenDestinations = new HashSet<string>(HeaderDestinations)
		{
			"pict", "object", "bkmkstart", "bkmkend", "footnote", "annotation", "header", "footer",
			"headerl", "headerr", "headerf", "footerl", "footerr", "footerf", "nonshppict", "shppict", "datafield"
		};

		private readonly string source;
		private readonly RtfNode root;

		public RtfContent(string source)
		{
			this.source = source;
			root = Parse(source);
			var text = new StringBuilder();
			var fields = new List<FieldSpan>();
			ExtractText(root, text, fields, false);
			Text = text.ToString();
			Fields = fields;
		}

		public override DocumentFormat Format => DocumentFormat.Rtf;

		public override void Save(Stream stream)
		{
			var bytes = FileEncoding.GetBytes(source);
			stream.Write(bytes, 0, bytes.Length);
		}

		public override WordContent MailMerge(DataTable table, bool copyTemplateStyles)
		{
			// The header (font and colour tables, and the style sheet only when template styles are
			// copied) is written once, the body once per row.
			int bodyStart = BodyStart(root);
			var result = new StringBuilder("{");
			for (int i = 0; i < bodyStart; i++)
			{
				var node = root.Children[i];
				if (!copyTemplateStyles && node.Destination == "stylesheet")
					continue;
				Write(node, result, null);
			}
			for (int row = 0; row < table.Rows.Count; row++)
			{
				if (row > 0)
					result.Append("\\page ");
				for (int i = bodyStart; i < root.Children.Count; i++)
					Write(root.Children[i], result, table.Rows[row]);
			}
			result.Append('}');
			return new RtfContent(result.ToString());
		}

		internal static bool IsRtf(string source)
		{
			int pos = source.IndexOf('{');
			return pos >= 0 && source.Substring(pos).StartsWith("{\\rtf", StringComparison.Ordinal);
		}

		internal static RtfNode Parse(string source)
		{
			if (!IsRtf(source))
				throw new FormatException("The document is not in RTF format.");
			int pos = source.IndexOf('{') + 1;
			return ParseGroup(source, ref pos);
		}

		private static RtfNode ParseGroup(string s, ref int pos)
		{
			var group = new RtfNode { Kind = RtfNodeKind.Group, Children = new List<RtfNode>() };
			while (pos < s.Length)
			{
				char c = s[pos];
				if (c == '}')
				{
					pos++;
					return group;
				}
				if (c == '{')
				{
					pos++;
					group.Children.Add(ParseGroup(s, ref pos));
				}
				else if (c == '\\')
				{
					group.Children.Add(ParseControl(s, ref pos));
				}
				else if (c == '\r' || c == '\n')
				{
					group.Children.Add(new RtfNode { Kind = RtfNodeKind.Newline, Raw = c.ToString() });
					pos++;
				}
				else
				{
					int start = pos;
					while (pos < s.Length && s[pos] != '\\' && s[pos] != '{' && s[pos] != '}' && s[pos] != '\r' && s[pos] != '\n')
						pos++;
					group.Children.Add(new RtfNode { Kind = RtfNodeKind.Text, Raw = s.Substring(start, pos - start) });
				}
			}
			return group;
		}

		private static RtfNode ParseControl(string s, ref int pos)
		{
			int start = pos++;
			if (pos >= s.Length)
				return new RtfNode { Kind = RtfNodeKind.ControlSymbol, Raw = "\\" };
			if (!char.IsLetter(s[pos]))
			{
				if (s[pos] == '\'' && pos + 2 < s.Length)
					pos += 3;
				else
					pos++;
				return new RtfNode { Kind = RtfNodeKind.ControlSymbol, Raw = s.Substring(start, pos - start) };
			}
			int wordStart = pos;
			while (pos < s.Length && char.IsLetter(s[pos]))
				pos++;
			string word = s.Substring(wordStart, pos - wordStart);
			int? parameter = null;
			int numberStart = pos;
			if (pos < s.Length && (s[pos] == '-' || char.IsDigit(s[pos])))
			{
				pos++;
				while (pos < s.Length && char.IsDigit(s[pos]))
					pos++;
				if (int.TryParse(s.Substring(numberStart, pos - numberStart), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out int value))
					parameter = value;
			}
			if (pos < s.Length && s[pos] == ' ')
				pos++;
			return new RtfNode { Kind = RtfNodeKind.ControlWord, Raw = s.Substring(start, pos - start), Word = word, Parameter = parameter };
		}

		/// <summary>The index of the first child of the document group that belongs to the body.</summary>
		private static int BodyStart(RtfNode document)
		{
			for (int i = 0; i < document.Children.Count; i++)
			{
				var node = document.Children[i];
				switch (node.Kind)
				{
					case RtfNodeKind.Text:
						return i;
					case RtfNodeKind.Group:
						if (!HeaderDestinations.Contains(node.Destination ?? string.Empty))
							return i;
						break;
					case RtfNodeKind.ControlWord:
						if (node.Word == "pard" || node.Word == "sectd" || node.Word == "par" || node.Word == "plain" || node.Word == "field")
							return i;
						break;
				}
			}
			return document.Children.Count;
		}

		private static void ExtractText(RtfNode group, StringBuilder text, List<FieldSpan> fields, bool skipDestination)
		{
			if (group.Children.Any(c => c.IsWord("field")))
			{
				var span = new FieldSpan { CodeStart = text.Length };
				fields.Add(span);
				var instruction = group.Children.FirstOrDefault(c => c.Destination == "fldinst");
				if (instruction != null)
					text.Append(PlainText(instruction));
				span.CodeLength = text.Length - span.CodeStart;
				var result = group.Children.FirstOrDefault(c => c.Destination == "fldrslt");
				if (result != null)
					ExtractText(result, text, fields, false);
				return;
			}
			int skip = 0;
			foreach (var node in group.Children)
			{
				switch (node.Kind)
				{
					case RtfNodeKind.Group:
						if (!HiddenDestinations.Contains(node.Destination ?? string.Empty) && !(node.Children.Count > 0 && node.Children[0].Raw == "\\*"))
							ExtractText(node, text, fields, false);
						break;
					case RtfNodeKind.ControlWord:
						if (node.Word == "par" || node.Word == "sect" || node.Word == "page")
							text.Append("\r\n");
						else if (node.Word == "line")
							text.Append('\n');
						else if (node.Word == "tab")
							text.Append('\t');
						else if (node.Word == "u" && node.Parameter.HasValue)
						{
							text.Append((char)(node.Parameter.Value < 0 ? node.Parameter.Value + 65536 : node.Parameter.Value));
							skip = 1;
						}
						break;
					case RtfNodeKind.ControlSymbol:
						if (skip > 0) { skip--; break; }
						text.Append(SymbolText(node.Raw));
						break;
					case RtfNodeKind.Text:
						string raw = node.Raw;
						if (skip > 0 && raw.Length > 0) { raw = raw.Substring(1); skip--; }
						text.Append(raw);
						break;
				}
			}
		}

		private static string PlainText(RtfNode group)
		{
			var text = new StringBuilder();
			foreach (var node in group.Children)
			{
				if (node.Kind == RtfNodeKind.Group)
					text.Append(PlainText(node));
				else if (node.Kind == RtfNodeKind.Text)
					text.Append(node.Raw);
				else if (node.Kind == RtfNodeKind.ControlSymbol)
					text.Append(SymbolText(node.Raw));
			}
			return text.ToString();
		}

		private static string SymbolText(string raw)
		{
			if (raw.StartsWith("\\'", StringComparison.Ordinal) && raw.Length == 4 && byte.TryParse(raw.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out byte b))
				return AnsiEncoding.GetString(new[] { b });
			switch (raw)
			{
				case "\\\\": return "\\";
				case "\\{": return "{";
				case "\\}": return "}";
				case "\\~": return "\u00A0";
				case "\\_": return "\u2011";
				default: return string.Empty;
			}
		}

		/// <summary>Writes a node back as RTF, replacing MERGEFIELDs whose name is a column of the row.</summary>
		private static void Write(RtfNode node, StringBuilder output, DataRow row)
		{
			if (node.Kind != RtfNodeKind.Group)
			{
				output.Append(node.Raw);
				return;
			}
			if (row != null && node.Children.Any(c => c.IsWord("field")))
			{
				var instruction = node.Children.FirstOrDefault(c => c.Destination == "fldinst");
				string name = instruction == null ? null : MergeFieldName.Parse(PlainText(instruction));
				if (name != null && row.Table.Columns.Contains(name))
				{
					var result = node.Children.FirstOrDefault(c => c.Destination == "fldrslt");
					string value = Escape(ValueText(row[name]));
					output.Append('{');
					bool inserted = false;
					if (result != null)
						WriteResult(result, output, value, ref inserted, true);
					if (!inserted)
						output.Append(value);
					output.Append('}');
					return;
				}
			}
			output.Append('{');
			foreach (var child in node.Children)
				Write(child, output, row);
			output.Append('}');
		}

		/// <summary>The field result's formatting with its text replaced by the value.</summary>
		private static void WriteResult(RtfNode group, StringBuilder output, string value, ref bool inserted, bool outer)
		{
			foreach (var child in group.Children)
			{
				if (outer && (child.IsWord("fldrslt") || child.Raw == "\\*"))
					continue;
				switch (child.Kind)
				{
					case RtfNodeKind.Group:
						output.Append('{');
						WriteResult(child, output, value, ref inserted, false);
						output.Append('}');
						break;
					case RtfNodeKind.Text:
					case RtfNodeKind.ControlSymbol:
						if (!inserted)
						{
							output.Append(value);
							inserted = true;
						}
						break;
					case RtfNodeKind.ControlWord:
						if (child.Word == "u")
						{
							if (!inserted)
							{
								output.Append(value);
								inserted = true;
							}
						}
						else
							output.Append(child.Raw);
						break;
					default:
						output.Append(child.Raw);
						break;
				}
			}
		}

		private static string Escape(string value)
		{
			var result = new StringBuilder();
			foreach (char c in value.Replace("\r\n", "\n"))
			{
				if (c == '\\' || c == '{' || c == '}')
					result.Append('\\').Append(c);
				else if (c == '\n')
					result.Append("\\line ");
				else if (c > 127)
					result.Append("\\u").Append((int)(short)c).Append('?');
				else
					result.Append(c);
			}
			return result.ToString();
		}
	}
}

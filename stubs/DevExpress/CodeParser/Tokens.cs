// Stand-in for DevExpress (no registry serves it): splits XML and Visual Basic source into tokens
// (comments, strings, keywords, names, numbers, operators, tag delimiters) with their 1-based line
// and column ranges, for syntax highlighting.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace DevExpress.CodeParser
{
	/// <summary>
	/// Only None, Xml and Basic exist in this stub, while the DevExpress enum names more languages,
	/// C# among them.
	/// </summary>
	public enum ParserLanguageID { None, Xml, Basic }

	public enum TokenCategory
	{
		Text, Keyword, Identifier, String, Number, Operator, Comment, XmlComment, PreprocessorKeyword,
		HtmlEntity, HtmlOperator, HtmlServerSideScript, HtmlAttributeValue, HtmlTagDelimiter, HtmlComment
	}

	public struct SourcePoint
	{
		public SourcePoint(int line, int offset)
		{
			Line = line;
			Offset = offset;
		}

		public int Line { get; }
		public int Offset { get; }
	}

	public struct SourceRange
	{
		public SourceRange(SourcePoint start, SourcePoint end)
		{
			Start = start;
			End = end;
		}

		public SourcePoint Start { get; }
		public SourcePoint End { get; }
	}

	public class Token
	{
		public Token(SourceRange range, string value)
		{
			Range = range;
			Value = value;
		}

		public SourceRange Range { get; }
		public string Value { get; }
	}

	public class CategorizedToken : Token
	{
		public CategorizedToken(SourceRange range, string value, TokenCategory category) : base(range, value)
		{
			Category = category;
		}

		public TokenCategory Category { get; }
	}

	public class TokenCollection : IEnumerable<Token>
	{
		private readonly List<Token> tokens = new List<Token>();

		public int Count => tokens.Count;
		public void Add(Token token) => tokens.Add(token);
		public IEnumerator<Token> GetEnumerator() => tokens.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => tokens.GetEnumerator();
	}

	public interface ITokenCategoryHelper
	{
		TokenCollection GetTokens(string code);
	}

	public static class TokenCategoryHelperFactory
	{
		public static ITokenCategoryHelper CreateHelper(ParserLanguageID language)
		{
			switch (language)
			{
				case ParserLanguageID.Xml: return new RegexTokenHelper(XmlRules);
				case ParserLanguageID.Basic: return new RegexTokenHelper(BasicRules);
			}
			// Every language other than Xml and Basic gives null here, None included, so a caller
			// must check for null before tokenizing. DevExpress also returns a helper for C#,
			// which this stub does not.
			return null;
		}

		private static readonly Tuple<string, TokenCategory>[] XmlRules =
		{
			Tuple.Create(@"<!--.*?-->", TokenCategory.XmlComment),
			Tuple.Create(@"<!\[CDATA\[.*?\]\]>", TokenCategory.Text),
			Tuple.Create(@"</?|/?>|<\?|\?>", TokenCategory.HtmlTagDelimiter),
			Tuple.Create(@"(?<=</?|<\?)[\w:.-]+", TokenCategory.Keyword),
			Tuple.Create(@"""[^""]*""|'[^']*'", TokenCategory.HtmlAttributeValue),
			Tuple.Create(@"&#?\w+;", TokenCategory.HtmlEntity),
			Tuple.Create(@"=", TokenCategory.HtmlOperator),
			Tuple.Create(@"[\w:.-]+", TokenCategory.Identifier),
		};

		private static readonly string BasicKeywords = string.Join("|", new[]
		{
			"AddHandler", "AndAlso", "And", "As", "Boolean", "ByRef", "ByVal", "Call", "Case", "Catch", "Class", "Const", "Date", "Decimal", "Dim", "Do",
			"Double", "Each", "Else", "ElseIf", "End", "Enum", "Exit", "False", "Finally", "For", "Function", "Get", "Handles", "If", "Implements",
			"Imports", "In", "Inherits", "Integer", "Interface", "Is", "IsNot", "Let", "Long", "Loop", "Me", "Mod", "Module", "MyBase", "Namespace",
			"New", "Next", "Not", "Nothing", "Object", "Of", "On", "Option", "Optional", "Or", "OrElse", "Overrides", "Private", "Property",
			"Protected", "Public", "ReadOnly", "ReDim", "Return", "Select", "Set", "Shared", "Short", "Single", "Static", "Step", "String", "Sub",
			"Then", "Throw", "To", "True", "Try", "TypeOf", "Until", "Using", "While", "With", "Xor"
		});

		private static readonly Tuple<string, TokenCategory>[] BasicRules =
		{
			Tuple.Create(@"(?:'|\bREM\b)[^\n]*", TokenCategory.Comment),
			Tuple.Create(@"""(?:[^""\n]|"""")*""", TokenCategory.String),
			Tuple.Create(@"^[ \t]*#\w+", TokenCategory.PreprocessorKeyword),
			Tuple.Create(@"\b(?:" + BasicKeywords + @")\b", TokenCategory.Keyword),
			Tuple.Create(@"\b\d+(?:\.\d+)?\b", TokenCategory.Number),
			Tuple.Create(@"[A-Za-z_]\w*", TokenCategory.Identifier),
			Tuple.Create(@"[-+*/\\^&=<>(),.:]", TokenCategory.Operator),
		};

		private class RegexTokenHelper : ITokenCategoryHelper
		{
			private readonly Regex regex;
			private readonly TokenCategory[] categories;

			public RegexTokenHelper(Tuple<string, TokenCategory>[] rules)
			{
				regex = new Regex(string.Join("|", rules.Select((r, i) => "(?<t" + i + ">" + r.Item1 + ")")), RegexOptions.Singleline | RegexOptions.Multiline | RegexOptions.IgnoreCase);
				categories = rules.Select(r => r.Item2).ToArray();
			}

			public TokenCollection GetTokens(string code)
			{
				code = (code ?? string.Empty).Replace("\r\n", "\n");
				var lineStarts = new List<int> { 0 };
				for (int i = 0; i < code.Length; i++)
					if (code[i] == '\n')
						lineStarts.Add(i + 1);
				var tokens = new TokenCollection();
				foreach (Match m in regex.Matches(code))
				{
					int group = Enumerable.Range(0, categories.Length).First(i => m.Groups["t" + i].Success);
					tokens.Add(new CategorizedToken(new SourceRange(Point(lineStarts, m.Index), Point(lineStarts, m.Index + m.Length)), m.Value, categories[group]));
				}
				return tokens;
			}

			private static SourcePoint Point(List<int> lineStarts, int index)
			{
				int line = lineStarts.FindLastIndex(start => start <= index);
				return new SourcePoint(line + 1, index - lineStarts[line] + 1);
			}
		}
	}
}

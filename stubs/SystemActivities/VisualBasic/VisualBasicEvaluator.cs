// Stand-in for the Visual Basic expression compiler of System.Activities (not in Mono): parses and
// evaluates the simple kind of expression a workflow holds: variable and argument names, string,
// number and Boolean literals, Nothing, arithmetic, & (join), comparisons, Not/And/Or/AndAlso/
// OrElse/Xor, member access and method calls (also on String, Math, DateTime, TimeSpan, Convert,
// Guid), New, and the conversions CInt, CLng, CStr, CBool, CDec, CDbl, CDate. Anything else is
// reported as not supported.
using System;
using System.Activities;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Microsoft.VisualBasic.Activities
{
	internal static class VisualBasicEvaluator
	{
		private static readonly Dictionary<string, Type> KnownTypes = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase)
		{
			{ "String", typeof(string) }, { "Math", typeof(Math) }, { "DateTime", typeof(DateTime) }, { "TimeSpan", typeof(TimeSpan) },
			{ "Convert", typeof(Convert) }, { "Guid", typeof(Guid) }, { "Integer", typeof(int) }, { "Int32", typeof(int) },
			{ "Long", typeof(long) }, { "Int64", typeof(long) }, { "Decimal", typeof(decimal) }, { "Double", typeof(double) },
			{ "Boolean", typeof(bool) }, { "Byte", typeof(byte) }, { "Object", typeof(object) }, { "Exception", typeof(Exception) },
			{ "System.Exception", typeof(Exception) }, { "Environment", typeof(Environment) }
		};

		private static readonly Dictionary<string, Type> Conversions = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase)
		{
			{ "CInt", typeof(int) }, { "CLng", typeof(long) }, { "CStr", typeof(string) }, { "CBool", typeof(bool) },
			{ "CDec", typeof(decimal) }, { "CDbl", typeof(double) }, { "CDate", typeof(DateTime) }, { "CByte", typeof(byte) }
		};

		public static object Evaluate(string text, IEnumerable<KeyValuePair<string, Location>> names)
		{
			var parser = new Parser(text, names);
			var value = parser.ParseExpression();
			parser.ExpectEnd();
			return value;
		}

		/// <summary>The place a name stands for, to be written to.</summary>
		public static Location Locate(string text, IEnumerable<KeyValuePair<string, Location>> names)
		{
			var name = (text ?? "").Trim();
			foreach (var pair in names)
				if (string.Equals(pair.Key, name, StringComparison.OrdinalIgnoreCase))
					return pair.Value;
			throw new NotSupportedException($"'{text}' does not name a variable or argument in scope; only such names can be written to.");
		}

		private sealed class Parser
		{
			private readonly string text;
			private readonly IEnumerable<KeyValuePair<string, Location>> names;
			private readonly List<string> tokens = new List<string>();
			private int position;

			public Parser(string text, IEnumerable<KeyValuePair<string, Location>> names)
			{
				this.text = text ?? "";
				this.names = names;
				Tokenize();
			}

			private string Peek => position < tokens.Count ? tokens[position] : null;

			private bool Accept(string token)
			{
				if (Peek != null && string.Equals(Peek, token, StringComparison.OrdinalIgnoreCase))
				{
					position++;
					return true;
				}
				return false;
			}

			private void Expect(string token)
			{
				if (!Accept(token))
					throw Error($"'{token}' expected");
			}

			public void ExpectEnd()
			{
				if (Peek != null)
					throw Error($"unexpected '{Peek}'");
			}

			private Exception Error(string what) => new NotSupportedException($"Expression '{text}': {what}.");

			private void Tokenize()
			{
				int i = 0;
				while (i < text.Length)
				{
					char c = text[i];
					if (char.IsWhiteSpace(c)) { i++; continue; }
					if (c == '"')
					{
						var sb = new StringBuilder("\"");
						i++;
						while (true)
						{
							if (i >= text.Length) throw Error("unterminated string");
							if (text[i] == '"')
							{
								if (i + 1 < text.Length && text[i + 1] == '"') { sb.Append('"'); i += 2; continue; }
								i++;
								break;
							}
							sb.Append(text[i++]);
						}
						tokens.Add(sb.ToString());
						continue;
					}
					if (char.IsDigit(c))
					{
						int start = i;
						while (i < text.Length && (char.IsDigit(text[i]) || text[i] == '.')) i++;
						if (i < text.Length && "DRLIFS".IndexOf(char.ToUpperInvariant(text[i])) >= 0 && (i + 1 >= text.Length || !char.IsLetterOrDigit(text[i + 1]))) i++;
						tokens.Add("#" + text.Substring(start, i - start));
						continue;
					}
					if (char.IsLetter(c) || c == '_')
					{
						int start = i;
						while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '_')) i++;
						tokens.Add(text.Substring(start, i - start));
						continue;
					}
					if (i + 1 < text.Length && (text.Substring(i, 2) == "<>" || text.Substring(i, 2) == "<=" || text.Substring(i, 2) == ">="))
					{
						tokens.Add(text.Substring(i, 2));
						i += 2;
						continue;
					}
					if ("=<>+-*/\\&().,".IndexOf(c) >= 0)
					{
						tokens.Add(c.ToString());
						i++;
						continue;
					}
					throw Error($"unexpected character '{c}'");
				}
			}

			public object ParseExpression()
			{
				var left = ParseAnd();
				while (true)
				{
					// The right side of OrElse is evaluated here even when the left is True, so x
					// Is Nothing OrElse x.Length = 0 fails on Nothing, where VB skips the right
					// side. Xor also shares a level with Or here, while VB ranks Xor below Or: a
					// Xor b Or c is (a Xor b) Or c here but a Xor (b Or c) in VB.
					if (Accept("OrElse")) { bool l = ToBool(left); var right = ParseAnd(); left = l || ToBool(right); }
					else if (Accept("Or")) { var right = ParseAnd(); left = Bitwise(left, right, (a, b) => a | b, (a, b) => a || b); }
					else if (Accept("Xor")) { var right = ParseAnd(); left = Bitwise(left, right, (a, b) => a ^ b, (a, b) => a ^ b); }
					else return left;
				}
			}

			private object ParseAnd()
			{
				var left = ParseNot();
				while (true)
				{
					// AndAlso likewise evaluates its right side even when the left is False,
					// unlike VB, which skips it.
					if (Accept("AndAlso")) { bool l = ToBool(left); var right = ParseNot(); left = l && ToBool(right); }
					else if (Accept("And")) { var right = ParseNot(); left = Bitwise(left, right, (a, b) => a & b, (a, b) => a && b); }
					else return left;
				}
			}

			private object ParseNot()
			{
				if (Accept("Not"))
				{
					var value = ParseNot();
					// Not on a number gives a Long here, and And, Or and Xor on numbers give a
					// Long through Bitwise. For Integer operands VB gives an Integer, so Not 5 is
					// the Integer -6 there.
					return value is bool b ? (object)!b : ~Convert.ToInt64(value, CultureInfo.InvariantCulture);
				}
				return ParseComparison();
			}

			private object ParseComparison()
			{
				var left = ParseConcat();
				while (true)
				{
					string op = Peek;
					if (op == "=" || op == "<>" || op == "<" || op == ">" || op == "<=" || op == ">=")
					{
						position++;
						var right = ParseConcat();
						left = Compare(left, right, op);
					}
					else if (Accept("IsNot")) { var right = ParseConcat(); left = !ReferenceEquals(left, right) && !(left != null && left.Equals(right) && left.GetType().IsValueType); }
					else if (Accept("Is")) { var right = ParseConcat(); left = ReferenceEquals(left, right) || (left != null && left.GetType().IsValueType && left.Equals(right)); }
					else return left;
				}
			}

			private object ParseConcat()
			{
				var left = ParseAdditive();
				while (Accept("&"))
					left = Convert.ToString(left, CultureInfo.CurrentCulture) + Convert.ToString(ParseAdditive(), CultureInfo.CurrentCulture);
				return left;
			}

			private object ParseAdditive()
			{
				var left = ParseMultiplicative();
				while (true)
				{
					if (Accept("+"))
					{
						var right = ParseMultiplicative();
						// Any String operand makes + join here. VB joins only two Strings; with
						// one String and one number it converts the String to Double and adds, so
						// "1" + 2 is "12" here but 3 in VB.
						left = left is string || right is string ? (object)(Convert.ToString(left, CultureInfo.CurrentCulture) + Convert.ToString(right, CultureInfo.CurrentCulture)) : Arithmetic(left, right, '+');
					}
					else if (Accept("-")) left = Arithmetic(left, ParseMultiplicative(), '-');
					else return left;
				}
			}

			private object ParseMultiplicative()
			{
				var left = ParseUnary();
				while (true)
				{
					// / always gives Double here, where VB gives Decimal for Decimal operands and
					// Single for Single ones. Also, *, /, \ and Mod share one level here, while VB
					// ranks \ below * and /, and Mod below \, so 7 Mod 2 * 3 is 3 here but 1 in
					// VB.
					if (Accept("*")) left = Arithmetic(left, ParseUnary(), '*');
					else if (Accept("/")) left = Convert.ToDouble(left, CultureInfo.InvariantCulture) / Convert.ToDouble(ParseUnary(), CultureInfo.InvariantCulture);
					else if (Accept("\\")) left = Convert.ToInt64(left, CultureInfo.InvariantCulture) / Convert.ToInt64(ParseUnary(), CultureInfo.InvariantCulture);
					else if (Accept("Mod")) left = Arithmetic(left, ParseUnary(), '%');
					else return left;
				}
			}

			private object ParseUnary()
			{
				if (Accept("-"))
					return Arithmetic(0, ParseUnary(), '-');
				if (Accept("+"))
					return ParseUnary();
				return ParsePostfix();
			}

			private object ParsePostfix()
			{
				object target = ParsePrimary(out Type staticType);
				while (true)
				{
					if (Accept("."))
					{
						string member = Peek;
						if (member == null || !(char.IsLetter(member[0]) || member[0] == '_'))
							throw Error("member name expected");
						position++;
						var args = Peek == "(" ? ParseArguments() : new List<object>();
						target = Invoke(staticType, target, member, args);
						staticType = null;
					}
					else if (Peek == "(" && staticType == null && target != null)
					{
						// Indexing: a(i) on an array, list or dictionary.
						var args = ParseArguments();
						target = Invoke(null, target, target is Array ? "GetValue" : "get_Item", args);
					}
					else
					{
						if (staticType != null)
							throw Error($"'{staticType.Name}' is a type, not a value");
						return target;
					}
				}
			}

			private List<object> ParseArguments()
			{
				Expect("(");
				var args = new List<object>();
				if (Accept(")"))
					return args;
				do
					args.Add(ParseExpression());
				while (Accept(","));
				Expect(")");
				return args;
			}

			private object ParsePrimary(out Type staticType)
			{
				staticType = null;
				string token = Peek ?? throw Error("value expected");
				position++;
				if (token == "(")
				{
					var value = ParseExpression();
					Expect(")");
					return value;
				}
				if (token[0] == '"')
					return token.Substring(1);
				if (token[0] == '#')
					return Number(token.Substring(1));
				if (string.Equals(token, "True", StringComparison.OrdinalIgnoreCase)) return true;
				if (string.Equals(token, "False", StringComparison.OrdinalIgnoreCase)) return false;
				if (string.Equals(token, "Nothing", StringComparison.OrdinalIgnoreCase)) return null;
				if (string.Equals(token, "New", StringComparison.OrdinalIgnoreCase))
				{
					var type = ParseTypeName();
					var args = Peek == "(" ? ParseArguments() : new List<object>();
					return Construct(type, args);
				}
				if (Conversions.TryGetValue(token, out var conversion) && Peek == "(")
				{
					var args = ParseArguments();
					if (args.Count != 1)
						throw Error($"{token} takes one value");
					return conversion == typeof(DateTime) && args[0] is string s ? DateTime.Parse(s, CultureInfo.CurrentCulture) : WorkflowExecutorAccess.Coerce(args[0], conversion);
				}
				foreach (var pair in names)
					if (string.Equals(pair.Key, token, StringComparison.OrdinalIgnoreCase))
						return pair.Value.Value;
				if (KnownTypes.TryGetValue(token, out var known))
				{
					staticType = known;
					return null;
				}
				throw Error($"'{token}' is not a variable or argument in scope");
			}

			private Type ParseTypeName()
			{
				var name = new StringBuilder(Peek ?? throw Error("type name expected"));
				position++;
				while (Peek == "." && position + 1 < tokens.Count)
				{
					position++;
					name.Append('.').Append(tokens[position++]);
				}
				if (KnownTypes.TryGetValue(name.ToString(), out var known))
					return known;
				var type = Type.GetType(name.ToString()) ?? AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(name.ToString())).FirstOrDefault(t => t != null)
					?? AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType("System." + name)).FirstOrDefault(t => t != null);
				return type ?? throw Error($"unknown type '{name}'");
			}

			private static object Number(string literal)
			{
				char suffix = char.ToUpperInvariant(literal[literal.Length - 1]);
				if (char.IsLetter(suffix))
					literal = literal.Substring(0, literal.Length - 1);
				switch (suffix)
				{
					case 'D': return decimal.Parse(literal, CultureInfo.InvariantCulture);
					case 'R': return double.Parse(literal, CultureInfo.InvariantCulture);
					case 'F': return float.Parse(literal, CultureInfo.InvariantCulture);
					case 'L': return long.Parse(literal, CultureInfo.InvariantCulture);
					case 'S': return short.Parse(literal, CultureInfo.InvariantCulture);
					case 'I': return int.Parse(literal, CultureInfo.InvariantCulture);
				}
				if (literal.Contains("."))
					return double.Parse(literal, CultureInfo.InvariantCulture);
				return int.TryParse(literal, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i) ? (object)i : long.Parse(literal, CultureInfo.InvariantCulture);
			}

			private static bool ToBool(object value) => value is bool b ? b : Convert.ToBoolean(value, CultureInfo.InvariantCulture);

			private static object Bitwise(object left, object right, Func<long, long, long> integer, Func<bool, bool, bool> boolean)
			{
				if (left is bool || right is bool)
					return boolean(ToBool(left), ToBool(right));
				return integer(Convert.ToInt64(left, CultureInfo.InvariantCulture), Convert.ToInt64(right, CultureInfo.InvariantCulture));
			}

			private static bool IsNumber(object value) => value is byte || value is short || value is int || value is long || value is float || value is double || value is decimal;

			private static object Arithmetic(object left, object right, char op)
			{
				if (left is DateTime date && right is TimeSpan span)
					return op == '+' ? date + span : date - span;
				if (left is DateTime d1 && right is DateTime d2 && op == '-')
					return d1 - d2;
				if (left is TimeSpan s1 && right is TimeSpan s2)
					return op == '+' ? s1 + s2 : s1 - s2;
				if (left is double || right is double || left is float || right is float)
				{
					double a = Convert.ToDouble(left, CultureInfo.InvariantCulture), b = Convert.ToDouble(right, CultureInfo.InvariantCulture);
					return op == '+' ? a + b : op == '-' ? a - b : op == '*' ? a * b : a % b;
				}
				if (left is decimal || right is decimal)
				{
					decimal a = Convert.ToDecimal(left, CultureInfo.InvariantCulture), b = Convert.ToDecimal(right, CultureInfo.InvariantCulture);
					return op == '+' ? a + b : op == '-' ? a - b : op == '*' ? a * b : a % b;
				}
				long x = Convert.ToInt64(left, CultureInfo.InvariantCulture), y = Convert.ToInt64(right, CultureInfo.InvariantCulture);
				long r = op == '+' ? x + y : op == '-' ? x - y : op == '*' ? x * y : x % y;
				// Byte and Short operands give Integer here, and an Integer result outside the
				// Integer range becomes Long, so 2147483647 + 1 is the Long 2147483648. In VB, two
				// Short operands give a Short and two Integer operands give an Integer.
				if ((left is long || right is long) || r > int.MaxValue || r < int.MinValue)
					return r;
				return (int)r;
			}

			private static bool Compare(object left, object right, string op)
			{
				int order;
				if (left == null || right == null)
				{
					// Nothing compares as the type's default: "" for text, 0 for numbers.
					if (left is string || right is string)
						order = string.CompareOrdinal((string)left ?? "", (string)right ?? "");
					else if (IsNumber(left) || IsNumber(right))
						order = Convert.ToDecimal(left ?? 0, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(right ?? 0, CultureInfo.InvariantCulture));
					else
						order = left == right ? 0 : 1;
				}
				else if (IsNumber(left) && IsNumber(right))
					order = Convert.ToDouble(left, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(right, CultureInfo.InvariantCulture));
				else if (left is string || right is string)
					order = string.CompareOrdinal(Convert.ToString(left, CultureInfo.InvariantCulture), Convert.ToString(right, CultureInfo.InvariantCulture));
				else if (left is IComparable comparable && left.GetType() == right.GetType())
					order = comparable.CompareTo(right);
				else
					order = Equals(left, right) ? 0 : 1;
				switch (op)
				{
					case "=": return order == 0;
					case "<>": return order != 0;
					case "<": return order < 0;
					case ">": return order > 0;
					case "<=": return order <= 0;
					default: return order >= 0;
				}
			}

			private object Invoke(Type staticType, object target, string member, List<object> args)
			{
				var type = staticType ?? target?.GetType() ?? throw Error($"'{member}' of Nothing");
				var flags = BindingFlags.Public | BindingFlags.IgnoreCase | (staticType != null ? BindingFlags.Static : BindingFlags.Instance);
				if (args.Count == 0)
				{
					var property = type.GetProperty(member, flags);
					if (property != null && property.GetIndexParameters().Length == 0)
						return property.GetValue(target);
					var field = type.GetField(member, flags);
					if (field != null)
						return field.GetValue(target);
				}
				var candidates = type.GetMethods(flags).Where(m => string.Equals(m.Name, member, StringComparison.OrdinalIgnoreCase) && m.GetParameters().Length == args.Count && !m.IsGenericMethodDefinition).ToList();
				if (args.Count > 0 && candidates.Count == 0)
				{
					var indexer = type.GetProperty(member, flags);
					if (indexer != null && indexer.GetIndexParameters().Length == args.Count)
						return indexer.GetValue(target, ConvertArgs(indexer.GetIndexParameters(), args));
				}
				foreach (var method in candidates.OrderBy(m => m.GetParameters().Count(p => args[p.Position] != null && p.ParameterType != args[p.Position].GetType())))
				{
					object[] converted;
					try
					{
						converted = ConvertArgs(method.GetParameters(), args);
					}
					catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException)
					{
						continue;
					}
					try
					{
						return method.Invoke(target, converted);
					}
					catch (TargetInvocationException e) when (e.InnerException != null)
					{
						throw e.InnerException;
					}
				}
				throw Error($"'{type.Name}' has no member '{member}' taking {args.Count} value(s)");
			}

			private static object[] ConvertArgs(ParameterInfo[] parameters, List<object> args) =>
				parameters.Select(p => WorkflowExecutorAccess.Coerce(args[p.Position], p.ParameterType)).ToArray();

			private object Construct(Type type, List<object> args)
			{
				foreach (var constructor in type.GetConstructors().Where(c => c.GetParameters().Length == args.Count))
				{
					try
					{
						return constructor.Invoke(ConvertArgs(constructor.GetParameters(), args));
					}
					catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException)
					{
					}
				}
				throw Error($"'{type.Name}' can't be made from {args.Count} value(s)");
			}
		}
	}
}

// Stand-in for DevExpress criteria (no registry serves it): the parser of the criteria language.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using Kind = DevExpress.Data.Filtering.CriteriaOperator.NodeKind;

namespace DevExpress.Data.Filtering
{
    /// <summary>
    /// Recursive descent over: Or / And / Not, comparisons (= == &lt;&gt; != &lt; &lt;= &gt; &gt;=),
    /// Is [Not] Null, In (...), function calls, [Property], 'text' ('' for a quote), numbers,
    /// True/False/Null, ? (a parameter without a value) and parentheses.
    /// </summary>
    internal sealed class CriteriaParser
    {
        private static readonly string[] ComparisonOperators = { "==", "<>", "!=", "<=", ">=", "=", "<", ">" };

        private readonly string text;
        private int position;

        public CriteriaParser(string text)
        {
            this.text = text;
        }

        public CriteriaOperator ParseAll()
        {
            var result = this.ParseOr();
            this.SkipWhiteSpace();
            if (this.position < this.text.Length)
            {
                throw this.Error("Unexpected text");
            }

            return result;
        }

        private CriteriaOperator ParseOr()
        {
            var operands = new List<CriteriaOperator> { this.ParseAnd() };
            while (this.TryKeyword("Or") || this.TrySymbol("||"))
            {
                operands.Add(this.ParseAnd());
            }

            return operands.Count == 1 ? operands[0] : new CriteriaOperator(Kind.Or, operands: operands.ToArray());
        }

        private CriteriaOperator ParseAnd()
        {
            var operands = new List<CriteriaOperator> { this.ParseNot() };
            while (this.TryKeyword("And") || this.TrySymbol("&&"))
            {
                operands.Add(this.ParseNot());
            }

            return operands.Count == 1 ? operands[0] : new CriteriaOperator(Kind.And, operands: operands.ToArray());
        }

        private CriteriaOperator ParseNot()
        {
            if (this.TryKeyword("Not") || this.TrySymbol("!"))
            {
                return new CriteriaOperator(Kind.Not, operands: this.ParseNot());
            }

            return this.ParseComparison();
        }

        private CriteriaOperator ParseComparison()
        {
            var left = this.ParsePrimary();
            if (this.TryKeyword("Is"))
            {
                var negate = this.TryKeyword("Not");
                if (!this.TryKeyword("Null"))
                {
                    throw this.Error("Null expected");
                }

                var isNull = new CriteriaOperator(Kind.IsNull, operands: left);
                return negate ? new CriteriaOperator(Kind.Not, operands: isNull) : isNull;
            }

            if (this.TryKeyword("In"))
            {
                var values = this.ParseArguments();
                var operands = new List<CriteriaOperator> { left };
                operands.AddRange(values);
                return new CriteriaOperator(Kind.In, operands: operands.ToArray());
            }

            foreach (var op in ComparisonOperators)
            {
                if (this.TrySymbol(op))
                {
                    var name = op == "==" ? "=" : op == "!=" ? "<>" : op;
                    return new CriteriaOperator(Kind.Binary, name, operands: new[] { left, this.ParsePrimary() });
                }
            }

            // Arithmetic operators (+ - * / %), Between and Like, which the DevExpress criteria
            // language accepts, are not parsed by this stub, so text that uses them stops here and
            // ends in an error.
            return left;
        }

        private CriteriaOperator ParsePrimary()
        {
            this.SkipWhiteSpace();
            if (this.position >= this.text.Length)
            {
                throw this.Error("Operand expected");
            }

            var c = this.text[this.position];
            if (c == '(')
            {
                this.position++;
                var inner = this.ParseOr();
                this.Expect(')');
                return inner;
            }

            if (c == '[')
            {
                var end = this.text.IndexOf(']', this.position + 1);
                if (end < 0)
                {
                    throw this.Error("] expected");
                }

                var name = this.text.Substring(this.position + 1, end - this.position - 1).Trim();
                this.position = end + 1;
                if (name.Length == 0)
                {
                    throw this.Error("Property name expected");
                }

                return new CriteriaOperator(Kind.Property, name);
            }

            if (c == '\'')
            {
                return new CriteriaOperator(Kind.Value, value: this.ReadString());
            }

            if (c == '?')
            {
                this.position++;
                return new CriteriaOperator(Kind.Parameter);
            }

            // This stub reads a number as int, or as decimal when it holds a point, and accepts no
            // type suffix; DevExpress reads a number with a point as double and takes suffixes
            // such as m for decimal.
            if (char.IsDigit(c) || ((c == '-' || c == '.') && this.position + 1 < this.text.Length && char.IsDigit(this.text[this.position + 1])))
            {
                return new CriteriaOperator(Kind.Value, value: this.ReadNumber());
            }

            if (char.IsLetter(c) || c == '_')
            {
                var start = this.position;
                while (this.position < this.text.Length && (char.IsLetterOrDigit(this.text[this.position]) || this.text[this.position] == '_'))
                {
                    this.position++;
                }

                var word = this.text.Substring(start, this.position - start);
                if (word.Equals("True", StringComparison.OrdinalIgnoreCase))
                {
                    return new CriteriaOperator(Kind.Value, value: true);
                }

                if (word.Equals("False", StringComparison.OrdinalIgnoreCase))
                {
                    return new CriteriaOperator(Kind.Value, value: false);
                }

                if (word.Equals("Null", StringComparison.OrdinalIgnoreCase))
                {
                    return new CriteriaOperator(Kind.Value);
                }

                this.SkipWhiteSpace();
                if (this.position < this.text.Length && this.text[this.position] == '(')
                {
                    return new CriteriaOperator(Kind.Function, word, operands: this.ParseArguments().ToArray());
                }

                // A bare name stands for the property of that name.
                return new CriteriaOperator(Kind.Property, word);
            }

            // Date literals between # signs and GUIDs in braces, which DevExpress parses, fall
            // through to this error in the stub.
            throw this.Error("Unexpected character '" + c + "'");
        }

        private List<CriteriaOperator> ParseArguments()
        {
            this.Expect('(');
            var arguments = new List<CriteriaOperator>();
            this.SkipWhiteSpace();
            if (this.position < this.text.Length && this.text[this.position] == ')')
            {
                this.position++;
                return arguments;
            }

            do
            {
                arguments.Add(this.ParseOr());
            }
            while (this.TrySymbol(","));

            this.Expect(')');
            return arguments;
        }

        private string ReadString()
        {
            var result = new StringBuilder();
            this.position++;
            while (this.position < this.text.Length)
            {
                var c = this.text[this.position++];
                if (c == '\'')
                {
                    if (this.position < this.text.Length && this.text[this.position] == '\'')
                    {
                        result.Append('\'');
                        this.position++;
                        continue;
                    }

                    return result.ToString();
                }

                result.Append(c);
            }

            throw this.Error("Unterminated text");
        }

        private object ReadNumber()
        {
            var start = this.position;
            this.position++;
            while (this.position < this.text.Length && (char.IsDigit(this.text[this.position]) || this.text[this.position] == '.'))
            {
                this.position++;
            }

            var number = this.text.Substring(start, this.position - start);
            if (number.IndexOf('.') < 0 && int.TryParse(number, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var integer))
            {
                return integer;
            }

            if (decimal.TryParse(number, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out var value))
            {
                return value;
            }

            throw this.Error("Invalid number");
        }

        private bool TryKeyword(string keyword)
        {
            this.SkipWhiteSpace();
            var end = this.position + keyword.Length;
            if (end > this.text.Length
                || string.Compare(this.text, this.position, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) != 0
                || (end < this.text.Length && (char.IsLetterOrDigit(this.text[end]) || this.text[end] == '_')))
            {
                return false;
            }

            this.position = end;
            return true;
        }

        private bool TrySymbol(string symbol)
        {
            this.SkipWhiteSpace();
            if (string.CompareOrdinal(this.text, this.position, symbol, 0, symbol.Length) != 0)
            {
                return false;
            }

            // "!" alone is Not; "!=" is a comparison.
            if (symbol == "!" && this.position + 1 < this.text.Length && this.text[this.position + 1] == '=')
            {
                return false;
            }

            this.position += symbol.Length;
            return true;
        }

        private void Expect(char c)
        {
            this.SkipWhiteSpace();
            if (this.position >= this.text.Length || this.text[this.position] != c)
            {
                throw this.Error("'" + c + "' expected");
            }

            this.position++;
        }

        private void SkipWhiteSpace()
        {
            while (this.position < this.text.Length && char.IsWhiteSpace(this.text[this.position]))
            {
                this.position++;
            }
        }

        private CriteriaParserException Error(string message)
        {
            return new CriteriaParserException(message + " at position " + this.position + " in: " + this.text);
        }
    }
}

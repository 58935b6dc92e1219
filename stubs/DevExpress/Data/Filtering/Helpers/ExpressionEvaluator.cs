// Stand-in for DevExpress criteria (no registry serves it): the members the parts call. Evaluates
// a criteria against objects through their property descriptors.
using System;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using Kind = DevExpress.Data.Filtering.CriteriaOperator.NodeKind;

namespace DevExpress.Data.Filtering.Helpers
{
    public class ExpressionEvaluator
    {
        private readonly PropertyDescriptorCollection properties;
        private readonly CriteriaOperator criteria;
        private readonly StringComparison comparison;

        public ExpressionEvaluator(PropertyDescriptorCollection properties, CriteriaOperator criteria, bool caseSensitive)
        {
            this.properties = properties ?? throw new ArgumentNullException(nameof(properties));
            this.criteria = criteria;
            this.comparison = caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        }

        /// <summary>
        /// The value of the criteria for <paramref name="source"/> (null reads every property as
        /// null). A property the descriptors do not hold throws <see cref="InvalidPropertyPathException"/>.
        /// </summary>
        public object Evaluate(object source)
        {
            return this.criteria == null ? null : this.Evaluate(this.criteria, source);
        }

        /// <summary>
        /// True when the criteria gives True for <paramref name="source"/>; an empty criteria fits
        /// everything.
        /// </summary>
        public bool Fit(object source)
        {
            return this.criteria == null || IsTrue(this.Evaluate(this.criteria, source));
        }

        private object Evaluate(CriteriaOperator node, object source)
        {
            switch (node.Kind)
            {
                case Kind.Property:
                    var property = this.properties.Find(node.Name, false) ?? throw new InvalidPropertyPathException(node.Name);
                    return source == null ? null : property.GetValue(source);
                case Kind.Value:
                    return node.Value;
                case Kind.Parameter:
                    // A parameter always gives null in this stub, as the parser never gives it a
                    // value; a DevExpress parameter carries the value passed for it.
                    return null;
                case Kind.And:
                    // Every operand is evaluated, so an unknown property anywhere is reported.
                    return node.Operands.Select(o => IsTrue(this.Evaluate(o, source))).ToList().All(b => b);
                case Kind.Or:
                    return node.Operands.Select(o => IsTrue(this.Evaluate(o, source))).ToList().Any(b => b);
                case Kind.Not:
                    return !IsTrue(this.Evaluate(node.Operands[0], source));
                case Kind.IsNull:
                    return this.Evaluate(node.Operands[0], source) == null;
                case Kind.In:
                    var left = this.Evaluate(node.Operands[0], source);
                    return node.Operands.Skip(1).Select(o => this.Evaluate(o, source)).ToList().Any(v => this.Compare(left, v) == 0);
                case Kind.Binary:
                    return this.EvaluateComparison(node.Name, this.Evaluate(node.Operands[0], source), this.Evaluate(node.Operands[1], source));
                default:
                    // Only the few functions below are built into this stub; DevExpress evaluates
                    // many more built-in functions, such as Iif or Substring, which here go to the
                    // custom-function lookup and throw when none is registered under that name.
                    return this.EvaluateFunction(node.Name, node.Operands.Select(o => this.Evaluate(o, source)).ToArray());
            }
        }

        private object EvaluateComparison(string op, object left, object right)
        {
            if (left == null || right == null)
            {
                // Null equals only null; ordering against null is false.
                switch (op)
                {
                    case "=":
                        return left == null && right == null;
                    case "<>":
                        return !(left == null && right == null);
                    default:
                        return false;
                }
            }

            var order = this.Compare(left, right);
            switch (op)
            {
                case "=":
                    return order == 0;
                case "<>":
                    return order != 0;
                case "<":
                    return order < 0;
                case "<=":
                    return order <= 0;
                case ">":
                    return order > 0;
                default:
                    return order >= 0;
            }
        }

        private object EvaluateFunction(string name, object[] arguments)
        {
            string Text(int index) => index < arguments.Length ? arguments[index] as string ?? arguments[index]?.ToString() : null;

            switch (name.ToLowerInvariant())
            {
                case "contains":
                    return Text(0) != null && Text(1) != null && Text(0).IndexOf(Text(1), this.comparison) >= 0;
                case "startswith":
                    return Text(0) != null && Text(1) != null && Text(0).StartsWith(Text(1), this.comparison);
                case "endswith":
                    return Text(0) != null && Text(1) != null && Text(0).EndsWith(Text(1), this.comparison);
                case "isnullorempty":
                    return string.IsNullOrEmpty(Text(0));
                case "lower":
                    return Text(0)?.ToLowerInvariant();
                case "upper":
                    return Text(0)?.ToUpperInvariant();
                case "trim":
                    return Text(0)?.Trim();
                case "len":
                    return Text(0)?.Length;
                default:
                    var custom = CriteriaOperator.GetCustomFunction(name);
                    if (custom != null)
                    {
                        return custom.Evaluate(arguments);
                    }

                    throw new InvalidOperationException("Unknown function " + name);
            }
        }

        private int Compare(object left, object right)
        {
            if (left == null || right == null)
            {
                return left == null && right == null ? 0 : left == null ? -1 : 1;
            }

            if (left is string || right is string)
            {
                if (left is Enum || right is Enum)
                {
                    return string.Compare(left.ToString(), right.ToString(), this.comparison);
                }

                return string.Compare(Convert.ToString(left, CultureInfo.InvariantCulture), Convert.ToString(right, CultureInfo.InvariantCulture), this.comparison);
            }

            if (IsNumber(left) && IsNumber(right))
            {
                return Convert.ToDecimal(left, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(right, CultureInfo.InvariantCulture));
            }

            if (left is IComparable comparable)
            {
                var converted = right.GetType() == left.GetType() ? right : Convert.ChangeType(right, left.GetType(), CultureInfo.InvariantCulture);
                return comparable.CompareTo(converted);
            }

            return left.Equals(right) ? 0 : 1;
        }

        private static bool IsNumber(object value)
        {
            return value is byte || value is sbyte || value is short || value is ushort || value is int || value is uint
                || value is long || value is ulong || value is float || value is double || value is decimal;
        }

        private static bool IsTrue(object value)
        {
            return value is bool b && b;
        }
    }
}

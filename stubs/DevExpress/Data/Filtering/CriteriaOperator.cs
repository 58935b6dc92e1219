// Stand-in for DevExpress criteria (no registry serves it): the members the parts call. A parsed
// filter expression in the criteria language ([Property] = 'text', And/Or/Not, Contains(...)...).
using System;
using System.Collections.Generic;

namespace DevExpress.Data.Filtering
{
    public class CriteriaOperator
    {
        internal enum NodeKind
        {
            Property,
            Value,
            Parameter,
            Binary,
            And,
            Or,
            Not,
            IsNull,
            In,
            Function,
        }

        internal CriteriaOperator(NodeKind kind, string name = null, object value = null, params CriteriaOperator[] operands)
        {
            this.Kind = kind;
            this.Name = name;
            this.Value = value;
            this.Operands = operands ?? new CriteriaOperator[0];
        }

        internal NodeKind Kind { get; }

        /// <summary>
        /// The property name, the comparison operator or the function name.
        /// </summary>
        internal string Name { get; }

        internal object Value { get; }

        internal IReadOnlyList<CriteriaOperator> Operands { get; }

        private static readonly Dictionary<string, ICustomFunctionOperator> CustomFunctions = new Dictionary<string, ICustomFunctionOperator>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Makes the function callable by its name in every criteria evaluated afterwards.</summary>
        public static void RegisterCustomFunction(ICustomFunctionOperator function)
        {
            lock (CustomFunctions)
            {
                CustomFunctions[function.Name] = function;
            }
        }

        internal static ICustomFunctionOperator GetCustomFunction(string name)
        {
            lock (CustomFunctions)
            {
                return CustomFunctions.TryGetValue(name, out var function) ? function : null;
            }
        }

        /// <summary>
        /// Parses <paramref name="criteria"/>; an empty text gives null. Throws
        /// <see cref="CriteriaParserException"/> on a syntax error.
        /// </summary>
        public static CriteriaOperator Parse(string criteria)
        {
            return string.IsNullOrWhiteSpace(criteria) ? null : new CriteriaParser(criteria).ParseAll();
        }

        /// <summary>
        /// Like <see cref="Parse"/>, but null on a syntax error.
        /// </summary>
        public static CriteriaOperator TryParse(string criteria)
        {
            try
            {
                return Parse(criteria);
            }
            catch (CriteriaParserException)
            {
                return null;
            }
        }
    }
}

/*
 * Checks DevExpress criteria strings against property descriptors. One method tells whether an
 * expression parses and evaluates for a type, the other whether an object satisfies it.
 */
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Helpers;
using System;
using System.ComponentModel;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions
{
	public static class FilteringExtensions
	{
		public static bool IsFilterExpressionValid(this Type source, string expression)
		{
			if (source == null)
			{
				throw new ArgumentNullException("source");
			}

			if (expression.IsEmpty())
			{
				throw new ArgumentNullException("expression");
			}

			var criteriaOperator = CriteriaOperator.TryParse(expression);
			if (criteriaOperator == null)
			{
				return false;
			}

			var evaluator = new ExpressionEvaluator(TypeDescriptor.GetProperties(source), criteriaOperator, false);

			try
			{
				// Evaluation is tried with a null object, and any exception it throws, such as
				// from an unknown property, is treated as invalid.
				evaluator.Evaluate(null);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public static bool IsFilterMatched(this object source, string expression)
		{
			if (source == null)
			{
				throw new ArgumentNullException("source");
			}

			if (expression.IsEmpty())
			{
				throw new ArgumentNullException("expression");
			}

			// Unlike TryParse above, Parse throws on bad syntax instead of returning null.
			var criteriaOperator = CriteriaOperator.Parse(expression);

			var evaluator = new ExpressionEvaluator(TypeDescriptor.GetProperties(source.GetType()), criteriaOperator, false);

			return evaluator.Fit(source);
		}
	}
}

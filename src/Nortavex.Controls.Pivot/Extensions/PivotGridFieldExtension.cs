using System;
using DevExpress.XtraPivotGrid;

namespace Nortavex.Controls.Pivot.Extensions
{
    public static class PivotGridFieldExtension
    {
        /// <summary>
        /// Prefix that marks a field Name as holding a format rules name.
        /// </summary>
        const string PrefixForFormatRulesName = "FormatRulesName_";

        /// <summary>
        /// Gets the field name that should be used in the sql statement when we save the positions of the fields.
        /// </summary>
        public static string GetDimensionSqlFieldName(this PivotGridField field)
        {
            if (field == null)
            {
                throw new ArgumentNullException(nameof(field));
            }

            string name = GetNameForFormatRules(field);
            if (!string.IsNullOrEmpty(name))
            {
                return name;
            }

            return field.FieldName;
        }

        /// <summary>
        /// Gets the field name that should be used in the sql statement when we save the positions of the fields.
        /// </summary>
        public static string GetMeasureSqlFieldName(this PivotGridField field)
        {
            if (field == null)
            {
                throw new ArgumentNullException(nameof(field));
            }

            string name = GetNameForFormatRules(field);
            if (!string.IsNullOrEmpty(name))
            {
                return name;
            }

            return field.FieldName;
        }

        public static void SetNameForFormatRules(this PivotGridField field, string name)
        {
            if (field == null)
            {
                throw new ArgumentNullException(nameof(field));
            }

            // The prefix is added here and removed again by GetNameForFormatRules.
            field.Name = PrefixForFormatRulesName + name;
        }

        /// <summary>
        /// Gets the name for format rules or typeformat that is the value of the field's Name without the unique prefix, usefull when we need to extract the 
        /// normal name in selected field event for example.
        /// </summary>
        public static string GetNameForFormatRules(this PivotGridField field)
        {
            var name = field.Name;
            if (name != null && name.StartsWith(PrefixForFormatRulesName, StringComparison.Ordinal))
            {
                return name.Substring(PrefixForFormatRulesName.Length);
            }

            // The field is not checked for null here, unlike the other methods.
            return name;
        }
    }
}

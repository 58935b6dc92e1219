/*
 * Sets the value format of one grid column through the base step, which locates the column.
 * ValueFormats gathers accepted format strings: named formats such as "Short Date" and custom
 * patterns such as "#,##0.00". Apply writes the format and IsApplied reads it back with the same
 * flag argument, so both look at the same format slot.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column {
    public class ChangeGridColumnValueFormatStep:ChangeGridColumnStepBase {
        /// <summary>
        /// Convenience constants only. The constructor accepts any string and passes it through
        /// unchanged.
        /// </summary>
        public static class ValueFormats {
            public const string TrueFalse = "True/False";
            public const string YesNo = "Yes/No";
            public const string OnOff = "On/Off";
            public const string ShortDate = "Short Date";
            public const string MediumDate = "Medium Date";
            public const string LongDate = "Long Date";
            public const string GeneralDate = "General Date";
            public const string MediumTime = "Medium Time";
            public const string LongTime = "Long Time";
            public const string PrimeDate = "ddd dd.MM.yyyy";
            public const string PrimeDateTime = "ddd dd.MM.yyyy HH:mm";
            public const string GeneralNumber = "General Number";
            public const string Currency = "Currency";
            public const string Fixed = "Fixed";
            public const string Standard = "Standard";
            public const string Percent = "Percent";
            public const string Scientific = "Scientific";
            public const string NumberWithDelimiter = "#,##0.##";
            public const string DecimalNumberWithDelimiter = "#,##0.00";
            public const string Month = "Month";
            public const string Week = "Week #0";
            public const string Weekday = "Weekday #0";
            public const string Quarter = "#0 Quarter";
        }

        private readonly string valueFormat;

        public ChangeGridColumnValueFormatStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName, string valueFormat) : base(businessObjectId, gridKey, gridColumnGuid, columnName) {
            this.valueFormat = valueFormat;
        }

        protected override void Apply(IUpdatableGridColumnInfo column) {
            // The flag true must match the get_ValueFormat call in IsApplied, otherwise the check
            // would read a different slot than the one written.
            column.set_ValueFormat(true, valueFormat);
        }

        /// <summary>
        /// Counts as applied when the current format equals the target ignoring case; null and
        /// empty count as the same, so an empty format is applied only when the target is empty too.
        /// </summary>
        protected override bool IsApplied(IUpdatableGridColumnInfo column) {
            return column.get_ValueFormat(true).EmptyOrEqual(valueFormat, StringComparison.InvariantCultureIgnoreCase);
        }

        public override string ToString() {
            // The format appears unshortened, so long custom patterns show in full.
            return $"Change column [{columnName}]({gridColumnGuid}) in grid [{gridKey}] value format to [{valueFormat}]";
        }
    }
}

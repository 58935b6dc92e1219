/*
 * Sets the translate format string of one grid column. The step accepts either a raw format string
 * or a cache-format enum value, which it maps to its string form. Lookup and application go
 * through the column-step base class, and completion is a case-insensitive comparison of the
 * column's current format with the target.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Customizations.Grid.Column
{
    public class ChangeGridColumnTranslateFormatStep : ChangeGridColumnStepBase
    {
        private readonly string translateFormat;

        /// <summary>
        /// Maps each supported cache format to the string written into the column; PictureKey is
        /// stored under a different name than its enum member.
        /// </summary>
        private static readonly IDictionary<ItemCacheFormat, string> itemCacheFormats
            = new Dictionary<ItemCacheFormat, string>
            {
                { ItemCacheFormat.Short, "Short" },
                { ItemCacheFormat.Medium, "Medium" },
                { ItemCacheFormat.Long, "Long" },
                { ItemCacheFormat.PictureKey, "PictureName" }
            };

        public ChangeGridColumnTranslateFormatStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName, string translateFormat)
            : base(businessObjectId, gridKey, gridColumnGuid, columnName)
        {
            // A raw format string is stored unchanged and is not checked against the mapped names.
            this.translateFormat = translateFormat;
        }

        public ChangeGridColumnTranslateFormatStep(long businessObjectId, string gridKey, string gridColumnGuid, string columnName, ItemCacheFormat translateFormat)
            : base(businessObjectId, gridKey, gridColumnGuid, columnName)
        {
            // Only the four mapped members work; any other value throws KeyNotFoundException
            // during construction.
            this.translateFormat = itemCacheFormats[translateFormat];
        }

        protected override void Apply(IUpdatableGridColumnInfo column)
        {
            column.TranslateFormat = translateFormat;
        }

        protected override bool IsApplied(IUpdatableGridColumnInfo column)
        {
            // Applied when the column's format equals the target, ignoring case; null and empty
            // count as the same, so an empty format is applied only when the target is empty too.
            return column.TranslateFormat.EmptyOrEqual(translateFormat, StringComparison.InvariantCultureIgnoreCase);
        }

        public override string ToString()
        {
            // The description always shows the string form, even when the step was built from the
            // enum.
            return "Change column [" + columnName + "](" + gridColumnGuid + ") in grid [" + gridKey + "] translate format to [" + translateFormat + "]";
        }
    }
}

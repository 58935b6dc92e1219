/*
 * Colors a DevExpress pivot grid. It first sets fixed colors on the grid's appearances, then its
 * custom-draw handlers paint field value headers and data cells with a blue gradient. The gradient
 * runs from the dark ColorMin at the outermost level to the light ColorMax at the innermost. Both
 * draw handlers read the level counts of the row and column areas from the control's view info and
 * ask CreateColorList for a gradient of matching length. Each gradient is built once per size and
 * kept in an instance cache. Selected cells, cells lacking a row or column field, and cells whose
 * applied format rule has a fill keep their own look.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using DevExpress.XtraEditors;
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    public class ColorHelper
    {
        private static readonly Color ColorHead=Color.FromArgb(54, 96, 146);
        private static readonly Color ColorMax=Color.FromArgb(227, 235, 245);
        private static readonly Color ColorMin=Color.FromArgb(110, 151, 200);
        private static readonly Color GrandTotalForeColor=Color.White;
        private static readonly Color HeaderBackColor=Color.White;

        /// <summary>
        /// Gradients longer than two colors, keyed by length; CreateColorList fills this on first
        /// request and returns the same list on every later call with that size.
        /// </summary>
        private readonly Dictionary<int, IReadOnlyList<Color>> _colorCache;
        /// <summary>
        /// Returned for any size of 1 or less, so level 0 is the only index that can be read from
        /// it.
        /// </summary>
        private readonly List<Color> _colorListWithSingeSize;
        /// <summary>
        /// Returned for size 2: level 0 gets ColorMin and level 1 gets ColorMax.
        /// </summary>
        private readonly List<Color> _colorListWithDoubleSize;

        public ColorHelper()
        {
            _colorCache = new Dictionary<int, IReadOnlyList<Color>>();

            _colorListWithSingeSize = new List<Color>
            {
                ColorMin
            };

            _colorListWithDoubleSize = new List<Color>
            {
                ColorMin, ColorMax
            };
        }

        /// <summary>
        /// Sets the static part of the scheme. Grand total cells get the dark head color for fill
        /// and border, with white text. Every header area gets a white background, and total and
        /// custom total cells get black text. InitializeHelper.InitOptions calls this while the
        /// control is inside BeginInit/EndInit.
        /// </summary>
        public void InitializePivotGridAppearance(PivotGridAppearances appearances)
        {
            SetBackColor(appearances.GrandTotalCell, ColorHead);
            SetBorderColor(appearances.GrandTotalCell, ColorHead);
            SetBackColor(appearances.DataHeaderArea, HeaderBackColor);
            SetBackColor(appearances.FieldHeader, HeaderBackColor);
            SetBackColor(appearances.RowHeaderArea, HeaderBackColor);
            SetBackColor(appearances.ColumnHeaderArea, HeaderBackColor);
            SetBackColor(appearances.HeaderArea, HeaderBackColor);
            SetForeColor(appearances.GrandTotalCell, Color.White);
            SetForeColor(appearances.TotalCell, Color.Black);
            SetForeColor(appearances.CustomTotalCell, Color.Black);
            SetForeColor(appearances.FieldValueGrandTotal, Color.White);
            SetForeColor(appearances.FieldValueTotal, Color.Black);
        }

        public void CustomDrawFieldValue(ExtendPivotGridControl pivotGridControl,
            PivotCustomDrawFieldValueEventArgs eventArgs)
        {
            // Grand total headers take the same head color as the grand total cells set in
            // InitializePivotGridAppearance and skip the gradient.
            if (eventArgs.ValueType == PivotGridValueType.GrandTotal)
            {
                SetBackColor(eventArgs.Appearance, ColorHead);
                SetBorderColor(eventArgs.Appearance, ColorHead);

                return;
            }

            // Level counts are reached through the explicit IPivotGridViewInfoDataOwner interface;
            // the header's own area, column or row, decides which count sizes the gradient.
            var pivotGridViewInfo = ((IPivotGridViewInfoDataOwner) pivotGridControl).DataViewInfo.ViewInfo;
            var levelCount = eventArgs.Item.IsColumn
                ? pivotGridViewInfo.ColumnAreaFields.LevelCount
                : pivotGridViewInfo.RowAreaFields.LevelCount;

            // Example: three column levels give ColorMin, (149, 179, 215), ColorMax, so a level 1
            // column header gets the middle shade. Item.Level must be below the level count, or
            // the indexer throws.
            var colorList = CreateColorList(levelCount);
            var color = colorList[eventArgs.Item.Level];
            SetBackColor(eventArgs.Appearance, color);
            SetBorderColor(eventArgs.Appearance, color);
        }

        /// <summary>
        /// Picks a data cell's shade from the sum of its row and column field area indexes, so
        /// cells deeper in both hierarchies get lighter. Only the background is set; borders keep
        /// the grid's own value.
        /// </summary>
        public void CustomDrawCell(ExtendPivotGridControl pivotGridControl, PivotCustomDrawCellEventArgs eventArgs)
        {
            if (pivotGridControl == null)
            {
                throw new ArgumentNullException(nameof(pivotGridControl));
            }

            if (eventArgs == null)
            {
                throw new ArgumentNullException(nameof(eventArgs));
            }

            // Selected cells keep whatever appearance the grid gives them.
            if (eventArgs.Selected)
            {
                return;
            }

            // A cell without a row field or a column field has no area index to place it in the
            // gradient, so it is not recolored.
            if (eventArgs.RowField == null)
            {
                return;
            }

            if (eventArgs.ColumnField == null)
            {
                return;
            }

            var rowIndex = eventArgs.RowIndex;
            var columnIndex = eventArgs.ColumnIndex;

            // If any format rule applies to this cell and that rule paints a fill, the rule's fill
            // stays. Rules that apply but set no fill still let the gradient through.
            if (pivotGridControl.FormatRules.Any(i => i.CheckValue(rowIndex, columnIndex) && HasFormattingFill(i.Rule)))
            {
                return;
            }

            var pivotGridViewInfo = ((IPivotGridViewInfoDataOwner) pivotGridControl).DataViewInfo.ViewInfo;
            var columnLevelCount = pivotGridViewInfo.ColumnAreaFields.LevelCount;
            var rowLevelCount = pivotGridViewInfo.RowAreaFields.LevelCount;
            var columnAreaIndex = eventArgs.ColumnField.AreaIndex;
            var rowAreaIndex = eventArgs.RowField.AreaIndex;
            // columnLevelCountIndex holds the last row area index and rowLevelCountLevel the last
            // column area index. Example with two row and two column levels: totalCount is 4. The
            // innermost cell (row and column area index 1) passes the middle test and gets a list
            // of rowLevel + 1 = 3, so index 2 is ColorMax. A cell at row index 0 and column index
            // 1 uses the 4-color list at index 1, (139, 172, 211). When either area has a single
            // level, the first test picks the totalCount list.
            var columnLevelCountIndex = rowLevelCount - 1;
            var rowLevelCountLevel = columnLevelCount - 1;
            var rowLevel = rowAreaIndex + columnAreaIndex;
            var totalCount = rowLevelCount + columnLevelCount;

            var colorList = rowLevelCountLevel == 0 || columnLevelCountIndex == 0
                ? CreateColorList(totalCount)
                : columnLevelCountIndex == rowAreaIndex && rowLevelCountLevel == columnAreaIndex
                    ? CreateColorList(rowLevel + 1)
                    : CreateColorList(totalCount);

            // When area indexes are below their area's level count, rowLevel is at most totalCount
            // - 2 in the totalCount lists and exactly the last index in the rowLevel + 1 list.
            var color = colorList[rowLevel];
            SetBackColor(eventArgs.Appearance, color);
        }

        /// <summary>
        /// Dispatches on the first of these export rule interfaces the rule implements, in the
        /// order listed, to the overload for that kind. A null rule, or one implementing none of
        /// them, counts as having no fill.
        /// </summary>
        private bool HasFormattingFill(FormatConditionRuleBase rule)
        {
            if (rule == null)
            {
                return false;
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleAboveBelowAverage)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleAboveBelowAverage);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleContains)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleContains);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleDateOccuring)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleDateOccuring);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleExpression)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleExpression);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleTopBottom)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleTopBottom);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleUniqueDuplicate)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleUniqueDuplicate);
            }

            if (rule is DevExpress.XtraExport.Helpers.IFormatConditionRuleValue)
            {
                return HasFormattingFill(rule as DevExpress.XtraExport.Helpers.IFormatConditionRuleValue);
            }

            return false;
        }

        /// <summary>
        /// Above/below average, date occurring and unique/duplicate rules expose their fill under
        /// Formatting, while the other kinds read it from Appearance. A null at any step yields
        /// false.
        /// </summary>
        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleAboveBelowAverage formatCondition)
        {
            return formatCondition?.Formatting?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleContains formatCondition)
        {
            return formatCondition?.Appearance?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleDateOccuring formatCondition)
        {
            return formatCondition?.Formatting?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleExpression formatCondition)
        {
            return formatCondition?.Appearance?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleTopBottom formatCondition)
        {
            return formatCondition?.Appearance?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleUniqueDuplicate formatCondition)
        {
            return formatCondition?.Formatting?.Fill != null;
        }

        private bool HasFormattingFill(DevExpress.XtraExport.Helpers.IFormatConditionRuleValue formatCondition)
        {
            return formatCondition?.Appearance?.Fill != null;
        }

        /// <summary>
        /// Each setter also turns on the matching Use option so the appearance applies the assigned
        /// color. A null appearance throws before anything changes.
        /// </summary>
        private static void SetBackColor(DevExpress.Utils.AppearanceObject appearanceObject, Color color)
        {
            if (appearanceObject == null)
            {
                throw new ArgumentNullException(nameof(appearanceObject));
            }

            appearanceObject.BackColor = color;
            appearanceObject.Options.UseBackColor = true;
        }

        private static void SetBorderColor(DevExpress.Utils.AppearanceObject appearanceObject, Color color)
        {
            if (appearanceObject == null)
            {
                throw new ArgumentNullException(nameof(appearanceObject));
            }

            appearanceObject.BorderColor = color;
            appearanceObject.Options.UseBorderColor = true;
        }

        private static void SetForeColor(DevExpress.Utils.AppearanceObject appearanceObject, Color color)
        {
            if (appearanceObject == null)
            {
                throw new ArgumentNullException(nameof(appearanceObject));
            }

            appearanceObject.ForeColor = color;
            appearanceObject.Options.UseForeColor = true;
        }

        /// <summary>
        /// Returns a gradient of exactly size colors, with ColorMin first, ColorMax last and inner
        /// colors interpolated per channel. Sizes of 2 or less use the prebuilt lists, so zero or a
        /// negative size still yields one color. Larger lists are cached, so repeated sizes return
        /// the same instance.
        /// </summary>
        private IReadOnlyList<Color> CreateColorList(int size)
        {
            if (size <= 1)
            {
                return _colorListWithSingeSize;
            }

            if (size == 2)
            {
                return _colorListWithDoubleSize;
            }

            if (_colorCache.ContainsKey(size))
            {
                return _colorCache[size];
            }

            // The byte channels are promoted to int in the arithmetic below, so the differences
            // ColorMax - ColorMin (117, 84, 45 for R, G, B) stay positive and every result lies
            // between the two ends.
            var colorListMax = ColorMax.R;
            var colorListMin = ColorMin.R;
            var colorListMaxg = ColorMax.G;
            var colorListMing = ColorMin.G;
            var colorListMaxb = ColorMax.B;
            var colorListMinb = ColorMin.B;

            var colorList = new List<Color>();
            colorList.Add(ColorMin);
            for (var i = 1; i < size - 1; i++)
            {
                // Each inner color moves i / size of the way, with integer division truncating:
                // for size 5 and i = 2, R is 110 + 234 / 5 = 156.
                var index = colorListMin + ((colorListMax - colorListMin) * i / size);
                var index1 = colorListMing + ((colorListMaxg - colorListMing) * i / size);
                var index2 = colorListMinb + ((colorListMaxb - colorListMinb) * i / size);
                colorList.Add(Color.FromArgb(index, index1, index2));
            }
            colorList.Add(ColorMax);

            // Only sizes above 2 reach this point, and the ContainsKey check earlier keeps Add
            // from meeting a duplicate key.
            _colorCache.Add(size, colorList);

            return colorList;
        }
    }
}

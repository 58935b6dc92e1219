/*
 * Describes one dimension field in the serialized pivot settings and turns it into a DevExpress
 * PivotGridField. ToPivotGridField creates a field with the stored area and visibility and then
 * calls ApplyToPivotGridField, which ConfigManager's merge also calls on restored fields, so a
 * merge refreshes caption, folder, allowed areas and field name while keeping the user's area and
 * visibility.
 */
using System.Runtime.Serialization;
using DevExpress.XtraPivotGrid;
using Nortavex.Controls.Pivot.PivotGrid.Helpers;
using Nortavex.Controls.Pivot.Extensions;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    [DataContract]
    public class PivotDimensionFieldSetting : IPivotFieldSetting
    {
        public PivotDimensionFieldSetting()
        {
        }

        /// <summary>
        /// Copies a grid field's current values; its FieldName is stored as SqlFieldName.
        /// </summary>
        public PivotDimensionFieldSetting(PivotGridField pivotGridField)
        {
            Area = pivotGridField.Area;
            Caption = pivotGridField.Caption;
            SqlFieldName = pivotGridField.FieldName;
            AllowedAreas = pivotGridField.AllowedAreas;
            DisplayFolder = pivotGridField.DisplayFolder;
            Visible = pivotGridField.Visible;
        }

        [DataMember]
        public PivotGridAllowedAreas AllowedAreas { get; set; }

        [DataMember]
        public PivotArea Area { get; set; }

        [DataMember]
        public string Caption { get; set; }

        [DataMember]
        public string DisplayFolder { get; set; }
        
        [DataMember(IsRequired = false)]
        public string BrowseGuid { get; set; }
        
        [DataMember]
        public SpecialFormatter SpecialFormatter { get; set; }

        [DataMember]
        public string SqlFieldName { get; set; }

        [DataMember]
        public TranslationFormat TranslationFormat { get; set; }

        [DataMember]
        public bool Visible { get; set; }

        public PivotGridField ToPivotGridField()
        {
            var field = new PivotGridField
            {
                Area = Area,
                Visible = Visible
            };

            ApplyToPivotGridField(field);
            return field;
        }

        public void ApplyToPivotGridField(PivotGridField field)
        {
            field.Caption = Caption;
            field.DisplayFolder = DisplayFolder;
            field.AllowedAreas = AllowedAreas;

            // Caption, folder and allowed areas are already set when this check throws, so a
            // rejected setting still leaves the field partly changed.
            if (TranslationFormat != TranslationFormat.None && SpecialFormatter != SpecialFormatter.None)
            {
                throw new System.Exception("TranslationFormat and SpecialFormatter can not be setted together");
            }

            // The format-rule name always uses the raw SQL name, even when FieldName below points
            // at a translated or formatted column.
            field.SetNameForFormatRules(SqlFieldName);

            // At most one mode applies: a translation maps the field to the translated column
            // name, a special formatter to the formatted column name with custom sorting, and
            // otherwise FieldName is the SQL name itself.
            if (TranslationFormat != TranslationFormat.None)
            {
                field.FieldName = ColumnNameHelper.GetTranslatedColumnName(SqlFieldName);
            }
            else if (SpecialFormatter != SpecialFormatter.None)
            {
                field.FieldName = ColumnNameHelper.GetFormattedColumnName(SqlFieldName);

                field.SortMode = PivotSortMode.Custom;
            }
            else
            {
                field.FieldName = SqlFieldName;
            }
        }
    }
}

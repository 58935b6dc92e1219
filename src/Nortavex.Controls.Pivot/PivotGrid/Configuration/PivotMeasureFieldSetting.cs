/*
 * Converts a grid measure field to a serializable setting and back. The constructor taking a field
 * copies its caption, SQL name, folder, cell format and visibility. ToPivotGridField builds a
 * data-area field and hands it to ApplyToPivotGridField, which also refreshes fields that already
 * exist. ApplyToPivotGridField reads CellFormat without checking it, so the parameterless
 * constructor and the deserialization hook both give it an empty format.
 */
using System;
using System.Runtime.Serialization;
using DevExpress.XtraPivotGrid;
using Nortavex.Controls.Pivot.Extensions;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    /// <summary>
    /// Serializable definition of a measure field; it always goes in the data area.
    /// </summary>
    [DataContract]
    public class PivotMeasureFieldSetting : IPivotFieldSetting
    {
        public PivotMeasureFieldSetting()
        {
            // Ensures CellFormat is never null for code that uses this constructor.
            this.CellFormat = new FormatInfoSetting();
        }

        public PivotMeasureFieldSetting(PivotGridField pivotGridField)
        {
            this.Caption = pivotGridField.Caption;
            this.SqlFieldName = pivotGridField.FieldName;
            this.DisplayFolder = pivotGridField.DisplayFolder;
            this.CellFormat = new FormatInfoSetting(pivotGridField.CellFormat);
            this.Visible = pivotGridField.Visible;
        }

        /// <summary>
        /// Data contract deserialization does not run constructors, so a stream without CellFormat
        /// would otherwise leave it null.
        /// </summary>
        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            if (this.CellFormat == null)
            {
                this.CellFormat = new FormatInfoSetting();
            }
        }

        [DataMember]
        public string Caption { get; set; }

        [DataMember]
        public FormatInfoSetting CellFormat { get; set; }

        [DataMember]
        public string DisplayFolder { get; set; }

        [DataMember]
        public Formula Formula { get; set; }

        [DataMember]
        public string SqlFieldName { get; set; }

        [DataMember]
        public bool Visible { get; set; }

        public PivotGridField ToPivotGridField()
        {
            var field = new PivotGridField
            {
                Area = PivotArea.DataArea,
                Visible = Visible
            };
            
            // Area and Visible are set only here, so applying this setting to a restored field
            // keeps that field's area and visibility.
            ApplyToPivotGridField(field);
            return field;
        }

        public void ApplyToPivotGridField(PivotGridField field)
        {
            if (field == null)
            {
                // The check comes before any property is written, so a null argument leaves
                // nothing half applied.
                throw new ArgumentNullException("field");
            }

            field.Caption = Caption;
            field.DisplayFolder = DisplayFolder;
            // Forcing DataArea keeps the field classed as a measure by the merge step in
            // ConfigManager.
            field.AllowedAreas = PivotGridAllowedAreas.DataArea;

            // CellFormat must not be null here.
            field.CellFormat.FormatType = CellFormat.FormatType;
            field.CellFormat.FormatString = CellFormat.FormatString;
            field.FieldName = SqlFieldName;

            // Measures keep FieldName equal to the SQL name, so format rules and the data column
            // share one name.
            field.SetNameForFormatRules(SqlFieldName);
        }
    }
}

using DevExpress.XtraPivotGrid;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    /// <summary>
    /// Interface with methods for configuring a field in a pivotgrid
    /// </summary>
    public interface IPivotFieldSetting
    {
        /// <summary>
        /// Gets or sets the <see cref="string"/> used for sql queries.
        /// </summary>
        string SqlFieldName { get; set; }

        /// <summary>
        /// Apply the settings to the pivot field.
        /// </summary>
        /// <param name="field">Gets a pivotfield which settings are being applied to.</param>
        void ApplyToPivotGridField(PivotGridField field);

        /// <summary>
        /// Creates a PivotGridField from the settings
        /// </summary>
        PivotGridField ToPivotGridField();
    }
}

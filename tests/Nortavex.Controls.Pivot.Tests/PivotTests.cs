/*
 * Loads pivot grid settings from data-contract XML through ConfigManager and checks the fields it
 * creates on the grid. It also covers the localizer applied to captions and folders, saving,
 * resetting and restoring a user's field layout, and the helpers that map a grid field back to its
 * SQL field name.
 */
using System.Data;
using System.Linq;
using System.Reflection;
using DevExpress.XtraPivotGrid;
using Nortavex.Controls.Pivot.Extensions;
using Nortavex.Controls.Pivot.PivotGrid;
using Nortavex.Controls.Pivot.PivotGrid.Configuration;
using Xunit;

namespace Nortavex.Controls.Pivot.Tests
{
    public class PivotTests
    {
        /// <summary>
        /// One Region dimension in the row area under the folder Geo, one summed Sales measure, and
        /// a filter id column with its keys.
        /// </summary>
        private const string SettingsXml =
            "<PivotSettings xmlns=\"http://schemas.datacontract.org/2004/07/Nortavex.Controls.Pivot.PivotGrid.Configuration\">" +
            "<DimensionFields><PivotDimensionFieldSetting><AllowedAreas>RowArea ColumnArea</AllowedAreas><Area>RowArea</Area>" +
            "<BrowseGuid i:nil=\"true\" xmlns:i=\"http://www.w3.org/2001/XMLSchema-instance\"/><Caption>Region</Caption><DisplayFolder>Geo</DisplayFolder>" +
            "<SpecialFormatter>None</SpecialFormatter><SqlFieldName>Region</SqlFieldName><TranslationFormat>None</TranslationFormat><Visible>true</Visible>" +
            "</PivotDimensionFieldSetting></DimensionFields><FilterIdColumn>Id</FilterIdColumn><FilterKeys>K</FilterKeys>" +
            "<MeasureFields><PivotMeasureFieldSetting><Caption>Sales</Caption><CellFormat><FormatString/><FormatType>None</FormatType></CellFormat>" +
            "<DisplayFolder/><Formula>SUM</Formula><SqlFieldName>Sales</SqlFieldName><Visible>true</Visible></PivotMeasureFieldSetting></MeasureFields>" +
            "</PivotSettings>";

        private static ExtendPivotGridControl CreateGrid()
        {
            // The two non-public static folder-name fields are set by reflection before each grid
            // is constructed.
            var flags = BindingFlags.Static | BindingFlags.NonPublic;
            typeof(ExtendPivotGridControl).GetField("DimensionsFolderName", flags).SetValue(null, "Dimensions");
            typeof(ExtendPivotGridControl).GetField("MeasuresFolderName", flags).SetValue(null, "Measures");
            return new ExtendPivotGridControl();
        }

        [Fact]
        public void LoadSettingsBuildsLocalizedDimensionAndMeasureFields()
        {
            var grid = CreateGrid();
            var config = new ConfigManager();
            config.LoadSettings(grid, SettingsXml, s => "L" + s);

            var fields = grid.Fields.Cast<PivotGridField>().ToList();
            // The localizer prefixes L and is applied to the formula name and the measure caption
            // separately, giving LSUM(LSales).
            Assert.Equal(new[] { "LRegion", "LSUM(LSales)" }, fields.Select(f => f.Caption));
            // The measure field is allowed only in the data area.
            Assert.Equal(PivotGridAllowedAreas.DataArea, fields[1].AllowedAreas);
            Assert.Equal("LGeo", fields[0].DisplayFolder);
            // Lookup by field name ignores case, so REGION finds the Region setting.
            Assert.Equal("Region", config.GetDimensionFieldSettingByFieldName("REGION").SqlFieldName);
            Assert.Equal("K", config.GetControllerSettings().FilterKeys);
        }

        [Fact]
        public void UserSettingsRestoreTheSavedFieldLayout()
        {
            var grid = CreateGrid();
            var config = new ConfigManager();
            config.LoadSettings(grid, SettingsXml, s => s);
            grid.Fields[0].Area = PivotArea.ColumnArea;
            // Saved after moving Region to the column area, so the saved layout differs from the
            // loaded one.
            var saved = config.GetUserSettings(grid);

            // Reset puts the field back in the area from the loaded settings; applying the saved
            // layout then restores the column area without adding fields.
            config.ResetUserSettings(grid);
            Assert.Equal(PivotArea.RowArea, grid.Fields[0].Area);

            config.SetUserSettings(grid, saved, new Nortavex.Controls.Pivot.PivotGrid.Helpers.ColorHelper());
            Assert.Equal(PivotArea.ColumnArea, grid.Fields[0].Area);
            Assert.Equal(2, grid.Fields.Count);
        }

        [Fact]
        public void MeasureSavedWithoutCellFormatStillLoads()
        {
            var grid = CreateGrid();
            var config = new ConfigManager();
            // Removes the CellFormat element so the measure is deserialized without it.
            var xml = SettingsXml.Replace("<CellFormat><FormatString/><FormatType>None</FormatType></CellFormat>", string.Empty);

            config.LoadSettings(grid, xml, s => s);

            Assert.Equal(2, grid.Fields.Count);
            Assert.Equal(PivotGridAllowedAreas.DataArea, grid.Fields[1].AllowedAreas);
        }

        [Fact]
        public void SqlFieldNameComesFromTheFormatRulesNameElseFieldName()
        {
            var field = new PivotGridField { FieldName = "Region_Translated" };
            Assert.Equal("Region_Translated", field.GetDimensionSqlFieldName());

            // The name is stored with the FormatRulesName_ prefix and the measure helper returns
            // the text after it. Before this call, the dimension helper fell back to FieldName
            // because no such name was set.
            field.SetNameForFormatRules("Region");
            Assert.Equal("FormatRulesName_Region", field.Name);
            Assert.Equal("Region", field.GetMeasureSqlFieldName());
        }
    }
}

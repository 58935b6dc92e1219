/*
 * Builds a pivot grid's fields from an XML PivotSettings description and saves or restores a
 * user's layout on top of them. LoadSettings must run first: it deserializes and localizes the
 * settings, indexes dimension and measure entries by lower-cased SQL field name, then rebuilds the
 * control's fields, and the other methods read that state. GetUserSettings saves the layout as an
 * XML string, and SetUserSettings restores such a string and then reconciles the restored fields
 * with the loaded settings, dropping fields no longer configured and adding configured ones that
 * are missing. ResetUserSettings discards the user layout by clearing format rules and rebuilding
 * fields from the settings.
 */
using Nortavex.Controls.Pivot.PivotGrid.Helpers;
using DevExpress.Utils;
using DevExpress.XtraPivotGrid;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Globalization;
using System.Text;
using System.Runtime.Serialization;
using Nortavex.Controls.Pivot.Extensions;

namespace Nortavex.Controls.Pivot.PivotGrid.Configuration
{
    public class ConfigManager
    {
        /// <summary>
        /// Both dictionaries are keyed by SqlFieldName lower-cased with the invariant culture and
        /// stay null until LoadSettings runs.
        /// </summary>
        private Dictionary<string, PivotDimensionFieldSetting> _dimensionFieldSettingsDictionary;
        private Dictionary<string, PivotMeasureFieldSetting> _measureFieldSettingsDictionary;
        /// <summary>
        /// Deserialized, localized settings from the last LoadSettings call; ResetUserSettings and
        /// the merge after a restore reuse them.
        /// </summary>
        private PivotSettings _settings;

        /// <summary>
        /// Copies the filter and SQL replacement values into a new object, so setting properties on
        /// the result leaves the loaded settings unchanged.
        /// </summary>
        public PivotControllerSettings GetControllerSettings()
        {
            if (_settings == null)
            {
                throw new InvalidOperationException("Settings not loaded yet. Call LoadSettings before GetControllerSettings");
            }

            return new PivotControllerSettings
            {
                FilterIdColumn = _settings.FilterIdColumn,
                FilterKeys = _settings.FilterKeys,
                SqlStatementForReplace = _settings.SqlStatementForReplace,
            };
        }

        public PivotDimensionFieldSetting GetDimensionFieldSettingByFieldName(string fieldName)
        {
            if (fieldName == null)
            {
                throw new ArgumentNullException("fieldName");
            }

            // The name is lower-cased, so Region and REGION both find the entry stored for region;
            // an unknown name throws KeyNotFoundException, and before LoadSettings the dictionary
            // is null.
            return _dimensionFieldSettingsDictionary[fieldName.ToLower(CultureInfo.InvariantCulture)];
        }

        public PivotMeasureFieldSetting GetMeasureFieldSettingByFieldName(string fieldName)
        {
            if (fieldName == null)
            {
                throw new ArgumentNullException("fieldName");
            }

            return _measureFieldSettingsDictionary[fieldName.ToLower(CultureInfo.InvariantCulture)];
        }

        public string GetUserSettings(ExtendPivotGridControl pivotGridControl)
        {
            if (pivotGridControl == null)
                throw new ArgumentNullException("pivotGridControl");

            try
            {
                // These options match those in SetUserSettings: per-field layout and appearance,
                // format rules and data settings are stored, the grid's own options and appearance
                // are not, so a saved string restores exactly the parts it holds.
                var optionsForSave = new PivotGridOptionsLayout
                {
                    Columns =
                    {
                        AddNewColumns = false,
                        RemoveOldColumns = false,
                        StoreAppearance = true,
                        StoreAllOptions = false,
                        StoreLayout = true,
                    },
                    StoreFormatRules = true,
                    StoreDataSettings = true,
                    ResetOptions = PivotGridResetOptions.All,
                    StoreLayoutOptions = false,
                    StoreAllOptions = false,
                    AddNewGroups = false,
                    StoreAppearance = false
                };

                using (var stream = new MemoryStream())
                {
                    pivotGridControl.SaveLayoutToStream(stream, optionsForSave);
                    // SaveLayoutToStream leaves the position at the end; rewinding lets the reader
                    // return the whole XML instead of an empty string.
                    stream.Seek(0, SeekOrigin.Begin);

                    using (var streamReader = new StreamReader(stream))
                    {
                        return streamReader.ReadToEnd();
                    }
                }
            }
            catch
            {
            }

            // Reached only when saving or reading fails; the exception is swallowed and the caller
            // gets null instead of XML.
            return null;
        }

        public void LoadSettings(ExtendPivotGridControl pivotGridControl, string xml, Func<string, string> localizeFunc)
        {
            if (pivotGridControl == null)
            {
                throw new ArgumentNullException("pivotGridControl");
            }

            if (localizeFunc == null)
            {
                throw new ArgumentNullException("localizeFunc");
            }

            // InitSettings replaces _settings, so the dictionaries and fields below always reflect
            // this xml; two entries whose SQL names differ only in case make ToDictionary throw
            // ArgumentException.
            InitSettings(xml, localizeFunc);

            _dimensionFieldSettingsDictionary = _settings.DimensionFields.ToDictionary(x => x.SqlFieldName.ToLower(CultureInfo.InvariantCulture));
            _measureFieldSettingsDictionary = _settings.MeasureFields.ToDictionary(x => x.SqlFieldName.ToLower(CultureInfo.InvariantCulture));

            ApplySettings(_settings, pivotGridControl);
        }

        public void ResetUserSettings(ExtendPivotGridControl pivotGridControl)
        {
            if (pivotGridControl == null)
                throw new ArgumentNullException("pivotGridControl");

            // ApplySettings rebuilds only the field collection and does not touch FormatRules, so
            // the user's rules are cleared here first.
            pivotGridControl.FormatRules.Clear();

            // Needs a prior LoadSettings; with _settings still null, ApplySettings throws
            // ArgumentNullException.
            ApplySettings(_settings, pivotGridControl);
        }

        public void SetUserSettings(ExtendPivotGridControl pivotGridControl, string xml, ColorHelper colorHelper)
        {
            if (pivotGridControl == null)
                throw new ArgumentNullException("pivotGridControl");

            // A null or empty string leaves the grid and its fields unchanged.
            if (string.IsNullOrEmpty(xml))
            {
                return;
            }

            // Any failure while parsing, restoring or merging is swallowed, leaving the grid in
            // whatever state the failing step reached.
            try
            {
                var optionsForRestore = new PivotGridOptionsLayout
                {
                    Columns =
                    {
                        AddNewColumns = false,
                        RemoveOldColumns = false,
                        StoreAppearance = true,
                        StoreAllOptions = false,
                        StoreLayout = true,
                    },
                    StoreFormatRules = true,
                    StoreDataSettings = true,
                    ResetOptions = PivotGridResetOptions.All,
                    StoreLayoutOptions = false,
                    StoreAllOptions = false,
                    AddNewGroups = false,
                    StoreAppearance = false
                };

                // BeginUpdate and EndUpdate batch the restore, merge and option setup into one
                // update, and the finally block ends the update even when a step throws.
                pivotGridControl.BeginUpdate();
                try
                {
                    using (var stream = new MemoryStream())
                    using (var writer = new StreamWriter(stream))
                    {
                        writer.Write(xml);
                        // StreamWriter buffers its text; flushing moves it into the memory stream
                        // before rewinding, otherwise the control would read an empty or partial
                        // stream.
                        writer.Flush();
                        stream.Seek(0, SeekOrigin.Begin);

                        pivotGridControl.RestoreLayoutFromStream(stream, optionsForRestore);
                    }

                    // If the restored layout left no fields the merge returns false, and the
                    // fields are rebuilt from the loaded settings instead.
                    if (!MergeUserSettingsAndCurrentPivotSettings(pivotGridControl))
                    {
                        ApplySettings(_settings, pivotGridControl);
                    }

                    // Option setup runs last, on the final field set and still inside the update
                    // block.
                    InitializeHelper.InitOptions(pivotGridControl, colorHelper);
                }
                finally
                {
                    pivotGridControl.EndUpdate();
                }
            }
            catch
            {
            }
        }

        private static void SafeRemoveFile(string fileName)
        {
            try
            {
                File.Delete(fileName);
            }
            catch
            {
            }
        }

        private void InitSettings(string xml, Func<string, string> localizeFunc)
        {
            if (localizeFunc == null)
            {
                throw new ArgumentNullException("localizeFunc");
            }

            // Blank xml yields empty field lists and empty strings rather than nulls, so
            // LoadSettings builds empty dictionaries and GetControllerSettings returns empty
            // values.
            if (string.IsNullOrWhiteSpace(xml))
            {
                _settings = new PivotSettings
                {
                    MeasureFields = new List<PivotMeasureFieldSetting>(0),
                    DimensionFields = new List<PivotDimensionFieldSetting>(0),
                    FilterKeys = string.Empty,
                    FilterIdColumn = string.Empty,
                    SqlStatementForReplace = string.Empty,

                };
            }
            else
            {
                // The XML must match the PivotSettings data contract; malformed input throws here
                // and out of LoadSettings.
                var serializer = new DataContractSerializer(typeof(PivotSettings));

                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(xml)))
                {
                    _settings = (PivotSettings)serializer.ReadObject(stream);
                }
            }
            // Localization changes the deserialized entries in place, so captions and folders held
            // in _settings are already localized when fields are built.
            _settings.DimensionFields.ForEach(x =>
            {
                x.DisplayFolder = LocalizeDisplayFolder(x.DisplayFolder, localizeFunc);
                x.Caption = localizeFunc(x.Caption);
            });

            _settings.MeasureFields.ForEach(x =>
            {
                x.DisplayFolder = LocalizeDisplayFolder(x.DisplayFolder, localizeFunc);
                // With a formula whose string form is Sum, caption Amount and a localizeFunc that
                // returns its input, the measure caption becomes Sum(Amount).
                x.Caption = string.Format("{0}({1})", localizeFunc(x.Formula.ToString()), localizeFunc(x.Caption));
            });
        }

        private void ApplySettings(PivotSettings settings, ExtendPivotGridControl pivotGridControl)
        {
            if (settings == null)
            {
                throw new ArgumentNullException("settings");
            }

            if (pivotGridControl == null)
            {
                throw new ArgumentNullException("pivotGridControl");
            }

            // Clearing first makes the result depend only on the settings: dimensions are added
            // before measures, each group in list order.
            pivotGridControl.Fields.Clear();

            var dimensionPivotGridFields = settings.DimensionFields.Select(x => x.ToPivotGridField()).ToList();
            pivotGridControl.Fields.AddRange(dimensionPivotGridFields.ToArray());

            var measurePivotGridFields = settings.MeasureFields.Select(x => x.ToPivotGridField()).ToList();
            pivotGridControl.Fields.AddRange(measurePivotGridFields.ToArray());
        }

        private bool MergeUserSettingsAndCurrentPivotSettings(ExtendPivotGridControl pivotGridControl)
        {
            if (pivotGridControl == null)
                throw new ArgumentNullException("pivotGridControl");

            // An empty collection after a restore leaves nothing to merge; the caller then falls
            // back to ApplySettings.
            var pivotGridFields = pivotGridControl.Fields.Cast<PivotGridField>().ToList();
            if (pivotGridFields.Count == 0)
            {
                return false;
            }

            var fieldsForRemove = new List<PivotGridField>();
            var fieldsForAdd = new List<PivotGridField>();

            // Fields are split by whether DataArea is among their allowed areas: those allowing it
            // are matched to measure settings by measure SQL name, the rest to dimension settings
            // by dimension SQL name.
            var measurePivotGridFields = pivotGridFields
                .Where(x => x.AllowedAreas.HasFlag(PivotGridAllowedAreas.DataArea))
                .Select(x => Tuple.Create(x.GetMeasureSqlFieldName(), x)).ToList();

            var m = _measureFieldSettingsDictionary.ToDictionary(x => x.Key, x => (IPivotFieldSetting)x.Value);
            MergeFields(measurePivotGridFields, m, fieldsForRemove, fieldsForAdd);

            var dimensionPivotGridFields = pivotGridFields
                .Where(x => !x.AllowedAreas.HasFlag(PivotGridAllowedAreas.DataArea))
                .Select(x => Tuple.Create(x.GetDimensionSqlFieldName(), x)).ToList();

            var d = _dimensionFieldSettingsDictionary.ToDictionary(x => x.Key, x => (IPivotFieldSetting)x.Value);
            MergeFields(dimensionPivotGridFields, d, fieldsForRemove, fieldsForAdd);

            // Removals and additions from both passes are applied together only after all matching
            // is done.
            foreach (var f in fieldsForRemove)
                pivotGridControl.Fields.Remove(f);

            foreach (var f in fieldsForAdd)
                pivotGridControl.Fields.Add(f);

            return true;
        }

        /// <summary>
        /// Reconciles one group of existing fields with its settings: a field whose lower-cased
        /// name has a setting is updated in place through ApplyToPivotGridField, a field without
        /// one is queued for removal, and a setting with no matching field is queued as a new
        /// field. For example, existing fields amount and oldcol against settings Amount and Qty:
        /// amount is updated, oldcol removed and a new Qty field added.
        /// </summary>
        private void MergeFields(
            List<Tuple<string, PivotGridField>> pivotGridFields,
            Dictionary<string, IPivotFieldSetting> measureFieldSettingsDictionary,
            List<PivotGridField> fieldsForRemove,
            List<PivotGridField> fieldsForAdd)
        {
            foreach (var pivotGridFieldPair in pivotGridFields)
            {
                IPivotFieldSetting fieldSetting;

                var key = pivotGridFieldPair.Item1.ToLower(CultureInfo.InvariantCulture);
                if (measureFieldSettingsDictionary.TryGetValue(key, out fieldSetting))
                {
                    fieldSetting.ApplyToPivotGridField(pivotGridFieldPair.Item2);
                }
                else
                {
                    fieldsForRemove.Add(pivotGridFieldPair.Item2);
                }
            }

            // Two existing fields whose names match after lower-casing make ToDictionary throw
            // ArgumentException.
            var dimFieldDictionary = pivotGridFields.ToDictionary(x => x.Item1.ToLower(CultureInfo.InvariantCulture), x => x.Item2);
            foreach (var setting in measureFieldSettingsDictionary.Values)
            {
                var key = setting.SqlFieldName.ToLower(CultureInfo.InvariantCulture);
                PivotGridField pivotGridField;
                if (!dimFieldDictionary.TryGetValue(key, out pivotGridField))
                {
                    fieldsForAdd.Add(setting.ToPivotGridField());
                }
            }
        }

        /// <summary>
        /// Localizes each segment of a backslash-separated folder path: for Sales\\Region (two
        /// backslashes) the empty piece between them is dropped, Sales and Region each go through
        /// localizeFunc, and the results are joined with a backslash by the Join extension. Null,
        /// empty or whitespace folders come back unchanged.
        /// </summary>
        private string LocalizeDisplayFolder(string displayFolder, Func<string, string> localizeFunc)
        {
            if (string.IsNullOrWhiteSpace(displayFolder))
            {
                return displayFolder;
            }

            return displayFolder
                .Split(new[] { "\\" }, StringSplitOptions.RemoveEmptyEntries)
                .Select(localizeFunc)
                .Join("\\");
        }
    }
}

/*
 * Restores and saves a per-user splitter position for a base data preview, stored in binary form
 * under a fixed user-settings key. OnLayout loads the settings and applies the position to the
 * host. OnClose writes the current position back into the same object and saves it, so it relies
 * on OnLayout having filled userSettings first. Loading deserializes through SettingsTypeBinder,
 * which limits the types the stored bytes may produce.
 */
using System;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Administration;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.PortalDevelopment.Configuration;

namespace Nortavex.Business.PortalDevelopment.Configuration
{
    public class BaseDataOverviewItem : AdministrationBaseDataPreview
    {
        public const string BaseDataUserSettingsKey = "BaseDataUserSettingsInfo";

        private const int DefaultSplitterWidth = 100;

        private BaseDataUserSettingsInfo userSettings;

        protected override void OnLayout()
        {
            base.OnLayout();

            userSettings = GetOverviewSettings<BaseDataUserSettingsInfo>(BaseDataUserSettingsKey);

            // A stored position of 0, which includes a freshly created settings object, falls back
            // to 100.
            Host.SplitterPosHorizontal = userSettings.SplitterPosition != 0 ? userSettings.SplitterPosition : DefaultSplitterWidth;
        }

        protected override void OnClose(ref bool cancel)
        {
            userSettings.SplitterPosition = Host.SplitterPosHorizontal;

            SaveOverviewSettings(userSettings, BaseDataUserSettingsKey);

            base.OnClose(ref cancel);
        }

        public TSettingsObject GetOverviewSettings<TSettingsObject>(string widgetSettingsKey)
            where TSettingsObject : new()
        {
            // If the loader callback never runs, for example when nothing is stored under the key,
            // this default instance is returned.
            var widgetSettings = new TSettingsObject();

            UserSettings.LoadUserSetting(widgetSettingsKey,
                s =>
                {
                    var binaryFormatter = new BinaryFormatter();
                    binaryFormatter.Binder = new SettingsTypeBinder(typeof(TSettingsObject));
                    // Rewinds the stream so deserialization starts at its beginning whatever its
                    // current position.
                    s.Seek(0, SeekOrigin.Begin);
                    widgetSettings = (TSettingsObject)binaryFormatter.Deserialize(s);
                });

            return widgetSettings;
        }

        public void SaveOverviewSettings<TSettingsObject>(TSettingsObject widgetSettings, string widgetSettingsKey)
        {
            // A null settings object is not saved and causes no error.
            if (widgetSettings == null)
            {
                return;
            }

            UserSettings.SaveUserSetting(widgetSettingsKey,
                stream =>
                {
                    using (var writer = new StreamWriter(stream))
                    {
                        var formatter = new BinaryFormatter();
                        formatter.Serialize(stream, widgetSettings);
                    };
                });
        }

        /// <summary>
        /// Maps serialized type names to types. Any type found in the settings type's own assembly
        /// is accepted. Any other type must resolve by assembly-qualified name and be a primitive,
        /// an enum, string, decimal or DateTime.
        /// </summary>
        internal sealed class SettingsTypeBinder : SerializationBinder
        {
            private readonly Type settingsType;

            public SettingsTypeBinder(Type settingsType)
            {
                this.settingsType = settingsType;
            }

            public override Type BindToType(string assemblyName, string typeName)
            {
                // Only simple assembly names are compared, so a differing version or culture in
                // the stream still binds to the settings assembly.
                if (new AssemblyName(assemblyName).Name == settingsType.Assembly.GetName().Name)
                {
                    var ownType = settingsType.Assembly.GetType(typeName);
                    if (ownType != null)
                    {
                        return ownType;
                    }
                }

                var type = Type.GetType($"{typeName}, {assemblyName}");
                if (type != null && (type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(decimal) || type == typeof(DateTime)))
                {
                    return type;
                }

                // Reached for unresolvable or disallowed types, which makes Deserialize fail with
                // this exception.
                throw new SerializationException($"Type {typeName} is not allowed in user settings.");
            }
        }
    }
}

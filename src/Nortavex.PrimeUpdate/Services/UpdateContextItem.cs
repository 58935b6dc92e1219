/*
 * Adapts one opened portal business item to IUpdateContextItem, offering property access by name,
 * export to a backup file, import from an exported file and save. The file and save operations run
 * on the thread pool as super user. Disposing closes the item.
 */
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.IO;
using System.Threading.Tasks;
using Nortavex.Utils;

namespace Nortavex.PrimeUpdate.Services
{
    internal class UpdateContextItem : IUpdateContextItem
    {
        private readonly BusinessItem item;
        private const string ExportFolderName = "BackupItems";

        public UpdateContextItem(BusinessItem item)
        {
            this.item = item;
        }

        public object this[string propertyName]
        {
            get => item.Properties[propertyName].Value;
            set => item.Properties[propertyName].Value = value;
        }

        public void Dispose()
        {
            item?.Close();
        }

        public async Task Export(string folderName)
        {
            await Task.Run(() =>
            {
                // The file path is "<working dir>/BackupItems/<folderName>/<short item
                // text>_<GUID>", with characters that are not valid in file names replaced by '_'.
                var itemName = item.Portal.Cache.GetItemTextShort(item).ValidateFileName('_');
                var exportFileName = Path.Combine(Directory.GetCurrentDirectory(),
                    ExportFolderName,
                    folderName,
                    itemName + "_" + item.GUID);

                var directory = Path.GetDirectoryName(exportFileName);
                // Creates the backup folder on first export so the export can write its file.
                if (!Directory.Exists(directory))
                {
                    Directory.CreateDirectory(directory);
                }

                item.Portal.User.ExecuteAsSuperUser(() => item.Export(exportFileName));
            });
        }

        public async Task Import(string file)
        {
            await Task.Run(() =>
            {
                using (var reader = item.Portal.GetExportedItemFileReader(file))
                {
                    // Read header
                    reader.ReadString();

                    // The header string is consumed first so the reader is positioned at the item
                    // data when Import runs.
                    item.Portal.User.ExecuteAsSuperUser(() => item.Portal.Import(reader, item, true, false, true));
                }
            });
        }

        public async Task Save()
        {
            await Task.Run(() =>
            {
                item.Portal.User.ExecuteAsSuperUser(() =>
                {
                    item.Save();
                });
            });
        }
    }
}

/*
 * Stores each settings collection as a binary ".bw2user" file under the portal's UserPath in
 * "Settings". Files are named by business object GUID, with a "Browse_" prefix for browse layouts.
 * A file holds an Int32 item count, then for each item a length-prefixed string key, an Int32 byte
 * length and the bytes. Writing an empty collection deletes the file, and Read returns an empty
 * collection for a missing file, so the two agree. ReadAll rebuilds the object descriptors from
 * file names, and ReplaceAll deletes all files before copying another storage in.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
    /// <summary>
    /// Stores user settings as files in the user's settings directory.
    /// </summary>
    public class FileSystemSettingsStorage : IUserSettingsStorage
    {
        private readonly Portal portal;

        /// <summary>
        /// Constructor
        /// </summary>
        public FileSystemSettingsStorage(Portal portal)
        {
            this.portal = portal;

            // The directory is created up front so DeleteAll and ReadAll can enumerate it without
            // a prior Write.
            var directoryName = this.GetSettingsDirectoryName();
            if (!Directory.Exists(directoryName))
            {
                Directory.CreateDirectory(directoryName);
            }
        }

        public void Write(SettingsCollection settingsCollection, UserSettingsBusinessObject settingsBusinessObject)
        {
            // No zero-count file is written; the file is removed instead, and Read then yields an
            // empty collection.
            if (settingsCollection.IsEmpty)
            {
                this.TryDeleteFile(settingsBusinessObject);
                return;
            }

            // Checked again because the directory may have been removed after construction.
            var directoryName = this.GetSettingsDirectoryName();
            if (!Directory.Exists(directoryName))
            {
                Directory.CreateDirectory(directoryName);
            }

            try
            {
                // FileMode.Create truncates an existing file, so the new content fully replaces
                // the old.
                using var fileStream = new FileStream(this.GetFilename(settingsBusinessObject), FileMode.Create, FileAccess.Write);
                using var bw = new BinaryWriter(fileStream);
                this.WriteToStream(settingsCollection, bw);
            }
            catch (Exception)
            {
                // A partly written file is removed so Read does not parse truncated data; the
                // original exception is then rethrown.
                this.TryDeleteFile(settingsBusinessObject);
                throw;
            }
        }

        private void WriteToStream(SettingsCollection settingsCollection, BinaryWriter bw)
        {
            // For example, one item with key "A" and 3 bytes writes count 1, the length-prefixed
            // string "A", the length 3, then the 3 bytes.
            bw.Write(settingsCollection.Items.Count);
            foreach (var item in settingsCollection.Items)
            {
                bw.Write(item.Key);

                // The explicit byte length tells ReadFromStream how many bytes belong to this
                // item.
                bw.Write(item.Value.Length);
                bw.Write(item.Value);
            }
        }

        public void Delete(UserSettingsBusinessObject settingsBusinessObject)
        {
            this.TryDeleteFile(settingsBusinessObject);
        }

        public void DeleteAll()
        {
            var directoryName = this.GetSettingsDirectoryName();
            // Unlike TryDeleteFile, any failure to delete a file here propagates to the caller.
            var userSettingsFiles = Directory.EnumerateFiles(directoryName, "*.bw2user");
            foreach (var userSettingsFile in userSettingsFiles)
            {
                File.Delete(userSettingsFile);
            }
        }

        public SettingsCollection Read(UserSettingsBusinessObject settingsBusinessObject)
        {
            var filename = this.GetFilename(settingsBusinessObject);
            if (File.Exists(filename))
            {
                // FileShare.Read lets other readers open the same file at the same time.
                using var fileStream = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read);
                using var br = new BinaryReader(fileStream);
                return ReadFromStream(br);
            }

            return new SettingsCollection();
        }

        private static SettingsCollection ReadFromStream(BinaryReader br)
        {
            var result = new SettingsCollection();
            // Reads fields in exactly the order WriteToStream wrote them.
            var count = br.ReadInt32();
            for (var i = 0; i < count; i++)
            {
                var key = br.ReadString();
                var chuckLength = br.ReadInt32();
                var content = br.ReadBytes(chuckLength);
                result.Items.Add(key, content);
            }

            return result;
        }

        public IEnumerable<(UserSettingsBusinessObject, SettingsCollection)> ReadAll()
        {
            var directoryName = this.GetSettingsDirectoryName();

            var result = new List<(UserSettingsBusinessObject, SettingsCollection)>();
            foreach (var userSettingsFile in Directory.EnumerateFiles(directoryName, "*.bw2user"))
            {
                var filename = Path.GetFileNameWithoutExtension(userSettingsFile);
                // Files whose names end in "_1" are skipped and are not treated as settings.
                if (filename.EndsWith("_1"))
                {
                    continue;
                }

                // "Browse_<guid>" sets the browse flag and leaves the GUID part; any remaining
                // name that is not a GUID is skipped.
                var isBrowseLayout = filename.StartsWith("Browse_");
                if (isBrowseLayout)
                {
                    filename = filename.Substring("Browse_".Length);
                }

                if (!Guid.TryParse(filename, out _))
                {
                    continue;
                }

                var settingsBusinessObject = new UserSettingsBusinessObject(filename, isBrowseLayout);
                // Read reopens the file through GetFilename, which rebuilds the same name from the
                // descriptor.
                result.Add((settingsBusinessObject, this.Read(settingsBusinessObject)));
            }

            return result;
        }

        public void ReplaceAll(IUserSettingsStorage sourceStorage)
        {
            // This storage is cleared first; source collections that are empty then produce no
            // file.
            this.DeleteAll();

            foreach (var valueTuple in sourceStorage.ReadAll())
            {
                this.Write(valueTuple.Item2, valueTuple.Item1);
            }
        }

        private string GetSettingsDirectoryName()
        {
            return Path.Combine(this.portal.UserPath, "Settings");
        }

        private string GetFilename(UserSettingsBusinessObject settingsBusinessObject)
        {
            // For example, a browse layout gives "Settings\Browse_" + GUID + ".bw2user", and other
            // settings give "Settings\" + GUID + ".bw2user".
            return Path.Combine(this.GetSettingsDirectoryName(), (settingsBusinessObject.IsBrowseLayout ? "Browse_" : string.Empty) + settingsBusinessObject.BusinessObjectGuid + ".bw2user");
        }

        private void TryDeleteFile(UserSettingsBusinessObject settingsBusinessObject)
        {
            var filename = this.GetFilename(settingsBusinessObject);
            if (!File.Exists(filename))
            {
                return;
            }

            try
            {
                // Deletion failures are swallowed, so Write's cleanup cannot hide the exception it
                // rethrows.
                File.Delete(filename);
            }
            catch
            {
                // ignored
            }
        }

        private static readonly TraceSource ts = new TraceSource("Portal.UserSettings");
    }
}

/*
 * Saves and loads byte-stream settings in an IUserSetting store under keys prefixed with the class
 * name, so key Layout is stored as UserSettingsExtensions.Layout. Loading also supports a one-time
 * redirection when a getStream callback is given and the plain, unprefixed key exists. Its string
 * value is then used as a path to read from, and the plain key is removed afterwards. Errors
 * inside load and save are traced to Portal.UserSettings and not rethrown; only the argument
 * checks throw.
 */
using System;
using System.Diagnostics;
using System.IO;

using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
    public static class UserSettingsExtensions
    {
        private static readonly TraceSource trace = new TraceSource("Portal.UserSettings");

        /// <summary>
        /// keyNotExistsFunc runs when there is nothing to read: an empty path value, a null stream
        /// from getStream, or no bytes under the prefixed key.
        /// </summary>
        public static void LoadUserSetting(this IUserSetting source, string key, Action<Stream> action, Func<string, Stream> getStream = null, Action keyNotExistsFunc = null)
        {
            if (source == null)
            {
                throw new ArgumentNullException(nameof(source));
            }

            // An empty key also throws ArgumentNullException.
            if (key.IsEmpty())
            {
                throw new ArgumentNullException(nameof(key));
            }

            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            var versionedKey = GetVersionedKey(key);

            try
            {
                // This branch returns early, so the prefixed bytes are not read while the plain
                // key exists.
                if (getStream != null && source.KeyExists(key))
                {
                    string valuePath = source.GetString(key);

                    if (valuePath.IsEmpty())
                    {
                        keyNotExistsFunc?.Invoke();
                        return;
                    }

                    using (Stream stream = getStream(valuePath))
                    {
                        if (stream != null)
                        {
                            action(stream);
                        }
                        else
                        {
                            keyNotExistsFunc?.Invoke();
                        }
                    }

                    return;
                }

                var result = source.GetBytes(versionedKey);

                if (result.IsEmpty())
                {
                    keyNotExistsFunc?.Invoke();
                    return;
                }

                using (var stream = new MemoryStream(result))
                {
                    action(stream);
                }
            }
            catch (Exception e)
            {
                trace.Error(e, "Error on LoadUserSetting");
            }
            finally
            {
                // Runs even after an exception, so the plain key is removed whether or not reading
                // it worked, and the next load falls back to the prefixed bytes.
                if (getStream != null && source.KeyExists(key))
                {
                    source.RemoveValue(key);
                }
            }
        }

        /// <summary>
        /// The action writes the whole value into a memory stream; its bytes replace the value
        /// under the prefixed key, and Write then persists the store.
        /// </summary>
        public static void SaveUserSetting(this IUserSetting source, string key, Action<Stream> action)
        {
            if (source == null)
            {
                throw new ArgumentNullException(nameof(source));
            }

            if (key.IsEmpty())
            {
                throw new ArgumentNullException(nameof(key));
            }

            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            var versionedKey = GetVersionedKey(key);

            try
            {
                byte[] value = null;

                using (var stream = new MemoryStream())
                {
                    action(stream);
                    value = stream.ToArray();
                }

                source.SetValue(versionedKey, value);
                source.Write();
            }
            catch (Exception e)
            {
                trace.Error(e, "Error on SaveUserSetting");
            }
        }

        private static string GetVersionedKey(string key)
        {
            var keyVersion = $"{nameof(UserSettingsExtensions)}.{key}";

            return keyVersion;
        }
    }
}

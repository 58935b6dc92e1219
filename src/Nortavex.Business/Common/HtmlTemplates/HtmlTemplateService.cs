/*
 * Builds localized HTML from named templates. It loads a template, then replaces each [{key}]
 * placeholder with one of three things: text from a Replacements set, a translated caption, or a
 * business item text. Loading prefers a file in a custom directory beside the assembly, first in a
 * two-letter language subfolder and then at its root. If neither file exists, it falls back to an
 * embedded resource that has no language variant. The synchronous and asynchronous entry points
 * differ only in how they read the template: both get the culture from the portal and run the same
 * placeholder pass, which formats values with that culture.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using OblaTec.BW2Browser;
using JetBrains.Annotations;
using Nortavex.Utils;


namespace Nortavex.Business.Common.HtmlTemplates
{
    public class HtmlTemplateService
    {
        private const string PlaceholderStart = "[{";
        private const string PlaceholderEnd = "}]";
        private const string TranslationPrefix = "Translation:";
        private const string TemplateFileExtension = ".html";

        private readonly string customTemplatesRootPath;
        private readonly string standardTemplateNamespace;
        private readonly Portal portal;

        // this field is lazy due to circular dependency problem when using IOC to resolve
        private readonly Lazy<IBusinessItemTextService> businessItemTextService =
            new Lazy<IBusinessItemTextService>(() => ContainerFactory.GetItem<IBusinessItemTextService>());

        /// <summary>
        /// The custom directory is resolved against the folder holding this assembly, so a relative
        /// customTemplateDirectory points next to the binaries, not into the working directory.
        /// </summary>
        public HtmlTemplateService([NotNull] Portal portal, string customTemplateDirectory, [NotNull] string standardTemplateNamespace)
        {
            this.portal = portal;
            this.standardTemplateNamespace = standardTemplateNamespace;
            customTemplatesRootPath = Path.Combine(Path.GetDirectoryName(typeof(HtmlTemplateService).Assembly.Location), customTemplateDirectory);
        }

        /// <summary>
        /// Throws InvalidOperationException when neither a custom file nor the embedded resource
        /// exists. Throws KeyNotFoundException from the placeholder pass when a placeholder names a
        /// key missing from replacements.
        /// </summary>
        [NotNull]
        public string GetTemplate([NotNull] string templateName, [NotNull] int languageNumber, [NotNull] Replacements replacements)
        {
            var culture = portal.GetLanguageCulture(languageNumber);
            var htmlTemplate = LoadTemplateForLanguage(templateName, culture.TwoLetterISOLanguageName) ?? throw new InvalidOperationException("Html template " + templateName + " not found");
            htmlTemplate = ReplacePlaceholders(htmlTemplate, replacements, culture, languageNumber);
            return htmlTemplate;
        }

        /// <summary>
        /// Gives the same result as GetTemplate; only the template read is awaited, and the
        /// placeholder pass runs synchronously.
        /// </summary>
        public async Task<string> GetTemplateAsync([NotNull] string templateName, [NotNull] int languageNumber, [NotNull] Replacements replacements)
        {
            var culture = portal.GetLanguageCulture(languageNumber);
            var htmlTemplate = await LoadTemplateForLanguageAsync(templateName, culture.TwoLetterISOLanguageName) ?? throw new InvalidOperationException("Html template " + templateName + " not found");
            htmlTemplate = ReplacePlaceholders(htmlTemplate, replacements, culture, languageNumber);
            return htmlTemplate;
        }

        private async Task<string> LoadTemplateForLanguageAsync(string templateName, string twoLetterIsoLanguageName)
        {
            var customTemplatePath = GetCustomTemplatePath(templateName, twoLetterIsoLanguageName);
            if (File.Exists(customTemplatePath))
            {
                return await customTemplatePath.ReadAllTextAsync();
            }

            // The resource name is the namespace, a dot, the template name and .html. The language
            // plays no part here, so localized variants exist only as custom files.
            using var resourceStream = typeof(HtmlTemplateService).Assembly.GetManifestResourceStream(standardTemplateNamespace + "." + templateName + TemplateFileExtension);
            return resourceStream == null ? null : await resourceStream.ReadAllTextAsync();
        }

        private string LoadTemplateForLanguage(string templateName, string twoLetterIsoLanguageName)
        {
            var customTemplatePath = GetCustomTemplatePath(templateName, twoLetterIsoLanguageName);
            if (File.Exists(customTemplatePath))
            {
                return File.ReadAllText(customTemplatePath);
            }

            using var resourceStream = typeof(HtmlTemplateService).Assembly.GetManifestResourceStream(standardTemplateNamespace + "." + templateName + TemplateFileExtension);
            // A null stream means there is no such resource; returning null lets GetTemplate raise
            // its not-found error.
            if (resourceStream == null)
            {
                return null;
            }

            using var reader = new StreamReader(resourceStream);
            return reader.ReadToEnd();
        }

        /// <summary>
        /// Returns the language-specific path if that file exists, otherwise the root path whether
        /// or not it exists, so callers must still check existence. For example, Welcome with de
        /// tries root/de/Welcome.html and otherwise yields root/Welcome.html.
        /// </summary>
        private string GetCustomTemplatePath(string templateName, string twoLetterIsoLanguageName)
        {
            var customTemplatePath = Path.Combine(customTemplatesRootPath, twoLetterIsoLanguageName, templateName + TemplateFileExtension);
            if (!File.Exists(customTemplatePath))
            {
                customTemplatePath = Path.Combine(customTemplatesRootPath, templateName + TemplateFileExtension);
            }

            return customTemplatePath;
        }

        private string ReplacePlaceholders(string template, Replacements replacements, IFormatProvider formatProvider, int language)
        {
            if (string.IsNullOrEmpty(template))
            {
                return template;
            }

            // Splitting on both markers makes even indexes literal text and odd indexes
            // placeholder keys: Hi [{Name}]! gives the pieces Hi , Name and !. Start and end
            // markers are not told apart, so only the piece count is checked.
            var templateSplittedByPlaceholderStart = template.Split(new[] { PlaceholderStart, PlaceholderEnd }, StringSplitOptions.None);
            // Fewer than three pieces means there is no placeholder at all. An even count means a
            // marker without its partner, e.g. Hi [{Name gives two pieces. Both cases return the
            // template unchanged.
            if (templateSplittedByPlaceholderStart.Length < 3 || templateSplittedByPlaceholderStart.Length % 2 == 0)
            {
                // If at least 1 placeholder is not closed, return original template as-is.
                return template;
            }

            // In replacement text, CRLF becomes <br />, while literal template text keeps its line
            // breaks. A null replacement ends up empty in string.Join.
            return string.Join(string.Empty, templateSplittedByPlaceholderStart
                .Select((item, index) => index % 2 == 0 ? item : GetReplacement(item, replacements, formatProvider, language)?.Replace("\r\n", "<br />")));
        }

        /// <summary>
        /// Keys are resolved in this order: the translation prefix, then a key:format split, then
        /// an Id lookup, then formatting an IFormattable value, then the stored text, then
        /// Convert.ToString.
        /// </summary>
        private string GetReplacement(string key, Replacements replacements, IFormatProvider formatProvider, int languageNumber)
        {
            // An empty placeholder such as [{}] reaches here with an empty key and throws, so such
            // a template cannot be rendered.
            if (string.IsNullOrEmpty(key))
            {
                throw new ArgumentNullException(nameof(key));
            }

            if (key.StartsWith(TranslationPrefix))
            {
                // The language number is passed as two digits, so 7 becomes 07. Translation keys
                // are never looked up in replacements.
                return portal.Translation.GetFieldCaption(key.Substring(TranslationPrefix.Length), languageNumber.ToString("00"));
            }

            string format = null;
            // Only the first colon splits, so Start:dd.MM.yyyy HH:mm gives the key Start and the
            // format dd.MM.yyyy HH:mm.
            var firstColon = key.IndexOf(':');
            if (firstColon >= 0)
            {
                format = key.Substring(firstColon + 1);
                key = key.Substring(0, firstColon);
            }

            if (!replacements.ContainsKey(key))
            {
                throw new KeyNotFoundException("The replacement data don't contain key: [" + key + "]");
            }

            // Id entries are rendered by the business item text service, using the format as its
            // text format, or Medium when no format is given.
            if (replacements.TryGetValueAsId(key, out var id))
            {
                return string.IsNullOrEmpty(format)
                    ? businessItemTextService.Value.GetText(id, ItemCacheFormat.Medium, languageNumber)
                    : businessItemTextService.Value.GetText(id, format, languageNumber);
            }

            replacements.TryGetValue(key, out var value);

            // A format applies only to IFormattable values, such as a DateTime added with AddDate
            // under [{Start:yyyy}]. A format on a plain string value is ignored.
            if (!string.IsNullOrEmpty(format) && value is IFormattable formattable)
            {
                // Numeric, date & time formatting
                return formattable.ToString(format, formatProvider);
            }

            // Prefers the text prepared by Replacements, such as encoded strings and
            // culture-formatted dates and decimals. Otherwise it falls back to Convert.ToString
            // with the portal culture, e.g. for ints and longs, which yields empty for null.
            return replacements.TryGetValueAsString(key, out var replacementValueAsString) && replacementValueAsString != null ? replacementValueAsString : Convert.ToString(value, formatProvider) ?? string.Empty;
        }
    }
}

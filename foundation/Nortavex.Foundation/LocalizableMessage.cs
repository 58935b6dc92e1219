using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Nortavex
{
    /// <summary>
    /// A message that is translated when it is shown: a translation key, the text to use where the
    /// key has no translation, and named values for the text's placeholders. A placeholder is
    /// written <c>{name}</c> or <c>{name:format}</c>; the format goes to the value (numbers,
    /// dates) or, for an item id, to the translator that resolves the item's text. A placeholder
    /// without a value stays as it is.
    /// </summary>
    [Serializable]
    public class LocalizableMessage
    {
        private static readonly Regex Placeholder = new Regex(@"\{(?<name>[^{}:]+)(:(?<format>[^{}]*))?\}", RegexOptions.Compiled);

        private readonly Dictionary<string, Argument> arguments = new Dictionary<string, Argument>(StringComparer.Ordinal);

        /// <summary>
        /// A message whose text is also its translation key.
        /// </summary>
        public LocalizableMessage(string text)
            : this(text, text)
        {
        }

        /// <summary>
        /// A message translated under <paramref name="translationKey"/> (none when null), with
        /// <paramref name="text"/> where the key has no translation.
        /// </summary>
        public LocalizableMessage(string translationKey, string text)
        {
            this.TranslationKey = translationKey;
            this.Text = text;
        }

        /// <summary>
        /// Resolves what a message needs from the application: translations, item texts and the
        /// culture of a language.
        /// </summary>
        public interface ITranslator
        {
            /// <summary>
            /// The language a message is shown in when none is asked for.
            /// </summary>
            int DefaultLanguageNumber { get; }

            /// <summary>
            /// The display text of an item, in <paramref name="format"/> (null for the default).
            /// </summary>
            string ResolveId(long id, string format, int languageNumber);

            /// <summary>
            /// The translation of <paramref name="value"/>, or <paramref name="value"/> itself where
            /// there is none.
            /// </summary>
            string ResolveTranslation(string value, int languageNumber);

            IFormatProvider GetFormatProvider(int languageNumber);
        }

        public string TranslationKey { get; }

        /// <summary>
        /// The text used where the key has no translation.
        /// </summary>
        public string Text { get; }

        public void SetString(string name, string value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        public void SetInt32(string name, int value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        public void SetInt64(string name, long value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        public void SetDecimal(string name, decimal value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        public void SetDouble(string name, double value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        public void SetDateTime(string name, DateTime value)
        {
            this.Set(name, new Argument(ArgumentKind.Plain, value));
        }

        /// <summary>
        /// An item, shown as the item's text (the placeholder's format picks which text).
        /// </summary>
        public void SetId(string name, long id)
        {
            this.Set(name, new Argument(ArgumentKind.Id, id));
        }

        /// <summary>
        /// A translation key, shown translated.
        /// </summary>
        public void SetTranslation(string textPropertyName, string documentKey)
        {
            this.Set(textPropertyName, new Argument(ArgumentKind.Translation, documentKey));
        }

        /// <summary>
        /// Another message, shown translated into the same language.
        /// </summary>
        public void SetLocalizableMessage(string name, LocalizableMessage message)
        {
            this.Set(name, new Argument(ArgumentKind.Message, message));
        }

        public string GetTranslatedMessage(ITranslator translator)
        {
            if (translator == null)
            {
                throw new ArgumentNullException(nameof(translator));
            }

            return this.GetTranslatedMessage(translator, translator.DefaultLanguageNumber);
        }

        public string GetTranslatedMessage(ITranslator translator, int languageNumber)
        {
            if (translator == null)
            {
                throw new ArgumentNullException(nameof(translator));
            }

            string template = this.Text;
            if (!string.IsNullOrEmpty(this.TranslationKey))
            {
                string translated = translator.ResolveTranslation(this.TranslationKey, languageNumber);
                if (translated != null && (translated != this.TranslationKey || template == null))
                {
                    template = translated;
                }
            }

            IFormatProvider formatProvider = translator.GetFormatProvider(languageNumber) ?? CultureInfo.CurrentCulture;
            return this.Format(template, (argument, format) => argument.Translate(translator, languageNumber, format, formatProvider));
        }

        /// <summary>
        /// The untranslated text with its values filled in; items show as their ids.
        /// </summary>
        public override string ToString()
        {
            return this.Format(this.Text ?? this.TranslationKey, (argument, format) => argument.ToString(format, CultureInfo.CurrentCulture));
        }

        private void Set(string name, Argument argument)
        {
            if (name == null)
            {
                throw new ArgumentNullException(nameof(name));
            }

            this.arguments[name] = argument;
        }

        private string Format(string template, Func<Argument, string, string> render)
        {
            if (string.IsNullOrEmpty(template) || this.arguments.Count == 0)
            {
                return template;
            }

            return Placeholder.Replace(
                template,
                match =>
                {
                    Argument argument;
                    if (!this.arguments.TryGetValue(match.Groups["name"].Value, out argument))
                    {
                        return match.Value;
                    }

                    Group format = match.Groups["format"];
                    return render(argument, format.Success ? format.Value : null);
                });
        }

        private enum ArgumentKind
        {
            Plain,
            Id,
            Translation,
            Message,
        }

        [Serializable]
        private sealed class Argument
        {
            private readonly ArgumentKind kind;
            private readonly object value;

            public Argument(ArgumentKind kind, object value)
            {
                this.kind = kind;
                this.value = value;
            }

            public string Translate(ITranslator translator, int languageNumber, string format, IFormatProvider formatProvider)
            {
                switch (this.kind)
                {
                    case ArgumentKind.Id:
                        return translator.ResolveId((long)this.value, format, languageNumber);
                    case ArgumentKind.Translation:
                        return this.value == null ? null : translator.ResolveTranslation((string)this.value, languageNumber);
                    case ArgumentKind.Message:
                        return ((LocalizableMessage)this.value)?.GetTranslatedMessage(translator, languageNumber);
                    default:
                        return this.ToString(format, formatProvider);
                }
            }

            public string ToString(string format, IFormatProvider formatProvider)
            {
                if (this.kind == ArgumentKind.Message)
                {
                    return ((LocalizableMessage)this.value)?.ToString();
                }

                IFormattable formattable = this.value as IFormattable;
                return formattable != null ? formattable.ToString(format, formatProvider) : this.value as string;
            }
        }
    }
}

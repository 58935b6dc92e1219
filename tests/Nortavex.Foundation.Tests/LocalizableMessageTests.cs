using System;
using System.Collections.Generic;
using System.Globalization;
using Xunit;

namespace Nortavex.Foundation.Tests
{
    public class LocalizableMessageTests
    {
        [Fact]
        public void TranslatedTextIsFilledWithValuesInTheLanguagesCulture()
        {
            var translator = new FakeTranslator();
            translator.Translations["SalesTargetSumOfMonths"] = "Summe [{sum:f2}] statt [{total:f2}] am {date:d}";
            var message = new LocalizableMessage("SalesTargetSumOfMonths", "Sum [{sum:f2}] instead of [{total:f2}] on {date:d}");
            message.SetDecimal("sum", 1234.5m);
            message.SetDecimal("total", 7m);
            message.SetDateTime("date", new DateTime(2026, 3, 1));

            Assert.Equal("Summe [1234,50] statt [7,00] am 01.03.2026", message.GetTranslatedMessage(translator));
        }

        [Fact]
        public void KeyWithoutTranslationFallsBackToTheText()
        {
            var message = new LocalizableMessage("MissingKey", "Shop key [{key}] found [{count}] times");
            message.SetString("key", "A-1");
            message.SetInt32("count", 3);

            Assert.Equal("Shop key [A-1] found [3] times", message.GetTranslatedMessage(new FakeTranslator()));
        }

        [Fact]
        public void ItemsTranslationsAndNestedMessagesAreResolvedByTheTranslator()
        {
            var translator = new FakeTranslator();
            translator.Translations["Invoice"] = "Rechnung";
            translator.Translations["Inner"] = "innen {n}";
            var inner = new LocalizableMessage("Inner", "inner {n}");
            inner.SetInt64("n", 5);
            var message = new LocalizableMessage(null, "[{user:Medium}] {type} ({inner}) {unset}");
            message.SetId("user", 42);
            message.SetTranslation("type", "Invoice");
            message.SetLocalizableMessage("inner", inner);

            Assert.Equal("[item 42 Medium 7] Rechnung (innen 5) {unset}", message.GetTranslatedMessage(translator));
        }

        [Fact]
        public void ExceptionMessageIsTheUntranslatedTextWithItsValues()
        {
            var exception = new LocalizableException("FinancialDocumentRateNotUpdated", "Document [{documentNumber}] rate differs");
            exception.LocalizableMessage.SetString("documentNumber", "R-77");

            Assert.Equal("Document [R-77] rate differs", exception.Message);
            Assert.Equal("ContinueAnyway", new LocalizableException("ContinueAnyway").Message);
        }

        private sealed class FakeTranslator : LocalizableMessage.ITranslator
        {
            public Dictionary<string, string> Translations { get; } = new Dictionary<string, string>();

            public int DefaultLanguageNumber => 7;

            public string ResolveId(long id, string format, int languageNumber) => $"item {id} {format} {languageNumber}";

            public string ResolveTranslation(string value, int languageNumber)
            {
                string translation;
                return this.Translations.TryGetValue(value, out translation) ? translation : value;
            }

            public IFormatProvider GetFormatProvider(int languageNumber) => CultureInfo.GetCultureInfo("de-DE");
        }
    }
}

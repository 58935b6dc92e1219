/*
 * Chooses the parser for an incoming XML statement by trying every registered candidate. The
 * constructor registers factory delegates for three message versions with two message kinds each,
 * and all of them share one PortalDataProvider that resolves currency codes through
 * CurrencyCalculatorFactory. GetAccountStatementParser loads the text into an XDocument once,
 * creates a fresh parser for each candidate, and initializes only those that report themselves
 * suitable. It succeeds only when exactly one candidate matches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

using Nortavex.Business.FinancialMessages;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Finance.CashManagement.Iso20022
{
    class PortalDataProvider : IDataProvider
    {
        public long GetCurrencyId(string currencyCode)
        {
            return CurrencyCalculatorFactory.Instance.GetCurrency(currencyCode).Id;
        }
    }
    
    public class AccountStatementParserFactory : IAccountStatementParserFactory
    {
        /// <summary>
        /// Delegates are stored instead of parser objects, so each call builds new parsers, which
        /// matters because Init keeps the parsed document on the parser.
        /// </summary>
        private readonly ICollection<Func<IAccountStatementParser>> parserFactories;

        public AccountStatementParserFactory()
        {
            var dataProvider = new PortalDataProvider();
            parserFactories = new List<Func<IAccountStatementParser>>
            {
                // version 002
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V02.CashManagement053(dataProvider),
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V02.CashManagement054(dataProvider),
                // version 004
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V04.CashManagement053(dataProvider),
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V04.CashManagement054(dataProvider),
                // version 008
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V08.CashManagement053(dataProvider),
                () => new global::Nortavex.Business.Finance.CashManagement.Iso20022.V08.CashManagement054(dataProvider)
            };
        }

        public IAccountStatement GetAccountStatementParser(string xmlData)
        {
            // Empty input is rejected before any XML loading is tried.
            if (xmlData.IsEmpty())
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            var qualifiedParsers = new List<IAccountStatement>();

            using (var stream = XmlUtils.GenerateStreamFromUtf8String(xmlData))
            {
                // This load sits outside any catch, so malformed XML comes out as the XML
                // library's own exception and not as the localizable parse error.
                var xDocument = XDocument.Load(stream);

                foreach (var parser in parserFactories.Select(factory => factory()))
                {
                    if (parser.IsSuitable(xDocument))
                    {
                        // Init deserializes again from the original string rather than from
                        // xDocument, and an exception in it ends the whole loop.
                        parser.Init(xmlData);
                        qualifiedParsers.Add(parser);
                    }
                }
            }

            // Finding no match and finding several matches both produce the same generic format
            // error.
            if (qualifiedParsers.Count != 1)
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            return qualifiedParsers.Single();
        }
    }
}

/*
 * Base for XML statement parsers that are each bound to one deserialized document type. The
 * factory in this document first calls IsSuitable on an already loaded XDocument, then Init
 * deserializes the raw text into TDocument. Subclasses implement ParseStatementHeader and
 * ParseStatementRows on top of the stored document field, so those calls depend on a successful
 * Init. Currency codes are resolved through the injected data provider. A failed lookup becomes a
 * localizable error that names the code, and any deserialization failure is traced and rethrown as
 * one generic localizable parse error.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;

using Nortavex.Business.FinancialMessages;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Finance.CashManagement.Iso20022
{
    public abstract class AccountStatementParserBase<TDocument>
        : IAccountStatementParser
    {
        /// <summary>
        /// A single static TraceSource is shared by every instance and every subclass.
        /// </summary>
        protected static TraceSource ts = new TraceSource("Business.Financials.Payments.ISO20022");

        protected TDocument document;
        protected readonly IDataProvider dataProvider;

        public AccountStatementParserBase(IDataProvider dataProvider)
        {
            this.dataProvider = dataProvider;
        }

        public void Init(string xmlData)
        {
            // Resetting first means a failed Init leaves the default value rather than a document
            // from an earlier call.
            this.document = default(TDocument);
            xmlData = XmlUtils.PatchNamespace(xmlData, NameSpace);

            using (var stream = XmlUtils.GenerateStreamFromUtf8String(xmlData))
            {
                var deserializer = new XmlSerializer(typeof(TDocument));
                try
                {
                    this.document = (TDocument)deserializer.Deserialize(stream);
                }
                catch (Exception ex)
                {
                    TraceLogException(ex);

                    throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
                }
            }

            // A null deserialization result is rejected with the same error as a thrown exception,
            // so subclasses can assume document is set after Init returns.
            if (this.document == null)
            {
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }
        }

        public bool IsSuitable(XDocument source)
        {
            var rootName = GetSuitableRootElementName();
            var namespacePostfix = GetSuitableNamespacePostfix();

            // Passes if any attribute of the root ends with the postfix, for example a namespace
            // declaration, and fails if no attribute does.
            if (source.Root.Attributes().All(x => !x.Value.EndsWith(namespacePostfix)))
            {
                return false;
            }

            // This is a substring test on the local names of the root's direct children, not an
            // equality test, so any child whose name contains rootName qualifies.
            if (source.Root.Elements().All(x => !x.Name.LocalName.Contains(rootName)))
            {
                return false;
            }

            return true;
        }

        protected abstract string GetSuitableRootElementName();
        protected abstract string GetSuitableNamespacePostfix();

        public abstract AccountStatementData ParseStatementHeader();

        public abstract AccountStatementRowsData ParseStatementRows();

        protected abstract string NameSpace { get; }

        /// <summary>
        /// Any exception from the provider is replaced by a localizable error with the currency
        /// code filled into its message, and the original exception is not attached.
        /// </summary>
        protected long GetCurrencyId(string currencyCode)
        {
            try
            {
                return dataProvider.GetCurrencyId(currencyCode);
            }
            catch(Exception)
            {
                var ex = new LocalizableException("FinancialStatementParseWrongCurrency", "Financial statement can not be imported, because it contains currency, which can not be detected in Prime: [{currencyCode}]. Please, create corresponding currency and reimport statement");
                ex.LocalizableMessage.SetString("currencyCode", currencyCode);
                throw ex;
            }            
        }

        /// <summary>
        /// Appends the inner exception's message only when it is non-empty, then traces with event
        /// id 1 and passes the exception as a format argument.
        /// </summary>
        private void TraceLogException(Exception ex)
        {
            var text = "Deserialization error. " + ex.Message;

            if ((ex.InnerException != null) && (string.IsNullOrEmpty(ex.InnerException.Message) == false))
            {
                text = text + ": " + ex.InnerException.Message;
            }

            ts.TraceEvent(TraceEventType.Error, 1, text, ex);
        }
    }
}

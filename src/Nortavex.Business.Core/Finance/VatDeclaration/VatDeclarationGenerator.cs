/*
 * Turns loaded VAT data into a declaration model or an XML document. Every public method builds a
 * fresh VatDeclarationDataLoader over the shared portal, then passes the loaded data through
 * VatDeclarationCalculator. The model can be loaded for a company and date range, optionally
 * including provisional financial documents, or for an existing VAT accounting id. The XML path
 * adds VatDeclarationBuilder and serialization.
 */
using OblaTec.BW2Browser;
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace Nortavex.Business.Finance.VatDeclaration
{
    public class VatDeclarationGenerator : IVatDeclarationGenerator
    {
        private readonly OblaTec.BW2Browser.Portal portal;

        public VatDeclarationGenerator(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public VatDeclarationModel GenerateModel(long companyId, DateTime startDate, DateTime endDate, bool includeProvisionalFinancialDocuments)
        {
            var dataLoader = new VatDeclarationDataLoader(portal);
            var data = dataLoader.LoadData(companyId, startDate, endDate, includeProvisionalFinancialDocuments);

            var calculator = new VatDeclarationCalculator();
            return calculator.Calculate(data);
        }

        public VatDeclarationModel GenerateModel(long vatAccountingId)
        {
            var dataLoader = new VatDeclarationDataLoader(portal);
            var data = dataLoader.LoadData(vatAccountingId);

            var calculator = new VatDeclarationCalculator();
            return calculator.Calculate(data);
        }

        /// <summary>
        /// The result pairs the XML text with the loaded data's reporting end date.
        /// </summary>
        public ElectronicVatDeclaration GenerateXmlData(long vatAccountingId)
        {
            var dataLoader = new VatDeclarationDataLoader(portal);
            var data = dataLoader.LoadData(vatAccountingId);

            var calculator = new VatDeclarationCalculator();
            var model = calculator.Calculate(data);

            var builder = new VatDeclarationBuilder();
            var declaration = builder.GetDeclaration(model);

            return new ElectronicVatDeclaration(GenerateXmlData(declaration), data.ReportingTill);
        }

        /// <summary>
        /// Serializes into an in-memory buffer with indentation and UTF-8 without a byte order
        /// mark, then decodes the buffer as UTF-8 to return a string.
        /// </summary>
        public string GenerateXmlData(VATDeclaration declaration)
        {
            using (var ms = new MemoryStream())
            {
                var settings = new XmlWriterSettings
                {
                    Indent = true,
                    Encoding = new UTF8Encoding(false)
                };

                using (var sw = new StreamWriter(ms))
                using (var writer = XmlWriter.Create(sw, settings))
                {
                    var ser = new XmlSerializer(typeof(VATDeclaration));
                    ser.Serialize(writer, declaration);

                    return Encoding.UTF8.GetString(ms.ToArray());
                }
            }
        }
    }
}

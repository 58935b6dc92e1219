/*
 * Picks a ZUGFeRD parser for an XML string by asking each known parser whether the parsed document
 * suits it. Exactly one parser must accept the document.
 */
namespace Nortavex.Business.eBilling
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Xml.Linq;

    using Nortavex.Business.eBilling.ZugFerd.V1._0;
    using Nortavex.Connectivity.eBilling.Interfaces;

    using V22 = Business.eBilling.ZugFerd.V2._2;

    public class ZugferdParserFactory : IZugferdParserFactory
    {
        /// <summary>
        /// Holds one parser per supported version (1.0 and 2.2). They are created with the factory
        /// instance and shared by all calls.
        /// </summary>
        private readonly ICollection<IEBillingParser> parsers = new List<IEBillingParser>
                                                                    {
                                                                        new ZugFerdXmlParser(),
                                                                        new V22.ZugFerdXmlParser()
                                                                    };

        public IEBillingParser GetZugferdParser(string xmlDoc)
        {
            // Null or empty input is rejected before parsing. Malformed XML makes XDocument.Load
            // throw an XmlException instead of the format error.
            if (string.IsNullOrEmpty(xmlDoc))
            {
                throw new ArgumentException("xmlDoc");
            }

            var suitableParsers = new List<IEBillingParser>();

            // The string is loaded once through a text reader, so each parser checks the
            // same parsed document.
            using (var sr = new StringReader(xmlDoc))
            {
                var doc = XDocument.Load(sr);

                foreach (var parser in this.parsers)
                {
                    if (parser.IsSuitable(doc))
                    {
                        suitableParsers.Add(parser);
                    }
                }
            }

            // No match and several matches are both rejected with the same localized format error,
            // so Single below always finds exactly one parser.
            if (suitableParsers.Count != 1)
            {
                // Invalid generator protocol - there is no parser for it or parser ambiguity
                throw new LocalizableException("Iso20022ParseFail", "Unable to parse input message. Invalid file format.");
            }

            return suitableParsers.Single();
        }
    }
}

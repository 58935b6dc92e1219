using System;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Builds all objects for import or export of a given file.
    /// </summary>
    public class DataImportBuilder
    {
        private Portal m_Portal;
        private DataImportConfig m_Configuration;

        /// <summary>
        /// Initializes a new instance of the Nortavex.Connectivity.DataImport.DataImportBuilder class.
        /// </summary>
        /// <param name="p">
        /// A reference to the portal object.
        /// </param>
        /// <param name="configuration">
        /// Sets the configuration object for the new import file, to indicate the filename and when the file should 
        /// be imported or exported.
        /// </param>
        public DataImportBuilder(Portal p, DataImportConfig configuration)
        {
            m_Portal = p;
            m_Configuration = configuration;
        }

        /// <summary>
        /// Gets the new data import for the given import file.
        /// </summary>
        /// <returns>
        /// The data import object of the given file.
        /// </returns>
        public DataImport BuildDataImport()
        {
            // The gateway is built first; it builds its own key field and reference resolvers from
            // the same configuration.
            IGateway gateway = BuildGateway();
            Conversion conversion = BuildConversion();
            Reader reader = BuildReader();
            Tracker tracker = BuildTracker();
            return new DataImport(m_Portal, m_Configuration, gateway, conversion, reader, tracker);
        }

        /// <summary>
        /// Gets the tracker.
        /// </summary>
        /// <returns>
        /// The tracker object.
        /// </returns>
        public Tracker BuildTracker()
        {
            Tracker tracker = null;
            string trackerClassName = m_Configuration.TrackerClass;
            if (!string.IsNullOrEmpty(trackerClassName))
            {
                // Type.GetType returns null for a name it cannot find, and the default tracker is
                // used instead.
                Type trackerType = Type.GetType(trackerClassName);
                if (trackerType != null)
                {
                    // A custom tracker type needs a constructor taking the portal and the
                    // configuration.
                    tracker = (Tracker)Activator.CreateInstance(trackerType, m_Portal, m_Configuration);
                }
            }

            if (tracker == null)
            {
                tracker = new Tracker(m_Portal, m_Configuration);
            }

            return tracker;
        }

        /// <summary>
        /// Gets the item resolver (if found in the configuration).
        /// </summary>
        /// <returns>
        /// The item resolver.
        /// </returns>
        public KeyFieldResolver BuildKeyFieldResolver()
        {
            KeyFieldResolver resolver = null;
            // With no ItemResolver element this returns null, and the gateway may then choose its
            // own default.
            XElement resolverXml = m_Configuration.GatewayElement.Element("ItemResolver");
            if (resolverXml != null)
            {
                XAttribute nameAttribute = resolverXml.Attribute("name");
                if (nameAttribute == null || string.IsNullOrEmpty(nameAttribute.Value))
                {
                    throw new ArgumentException("Item resolver configuration element should have a non-empty name");
                }

                // Only KeyFieldTableResolver is recognised; any other non-empty name also leads to
                // null.
                if (nameAttribute.Value == "KeyFieldTableResolver")
                {
                    resolver = new KeyFieldTableResolver(m_Portal, from field in resolverXml.Elements("Field") select field.Value);
                }
            }

            return resolver;
        }

        /// <summary>
        /// Gets the default reference item resolver (if found in the configuration).
        /// </summary>
        /// <returns>
        /// The item resolver.
        /// </returns>
        public IGatewayResolver BuildDefaultReferenceResolver()
        {
            IGatewayResolver resolver = null;
            XElement resolverXml = m_Configuration.GatewayElement.Element("Resolvers");
            if (resolverXml != null)
            {
                resolver = new ResolverCollection(resolverXml);
            }
            else
            {
                // Without a Resolvers element every attribute path falls back to a cache resolver.
                ResolverCollection referenceResolver = new ResolverCollection();
                referenceResolver.Add("/[@*]", new CacheResolver());
                resolver = referenceResolver;
            }
            return resolver;
        }

        /// <summary>
        /// Gets the conversion instance.
        /// </summary>
        /// <returns>
        /// Instance of conversion object.
        /// </returns>
        public Conversion BuildConversion()
        {
            Conversion conversion = null;
            string conversionClassName = m_Configuration.ConversionClass;
            if (!string.IsNullOrEmpty(conversionClassName))
            {
                // An unknown class name yields null, so the import is built with no conversion.
                Type conversionType = Type.GetType(conversionClassName);
                if (conversionType != null)
                {
                    try
                    {
                        conversion = (Conversion)Activator.CreateInstance(conversionType, m_Configuration);
                    }
                    catch (TargetInvocationException tie)
                    {
                        if (tie.InnerException != null)
                        {
                            // The inner exception is rethrown so callers see the constructor's
                            // real error, not the reflection wrapper; its stack trace is reset.
                            throw tie.InnerException;
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }
            return conversion;
        }

        /// <summary>
        /// Gets the reader instance.
        /// </summary>
        /// <returns>
        /// Instance of reader object.
        /// </returns>
        public Reader BuildReader()
        {
            // Like the conversion, a missing or unknown reader class yields null.
            Reader reader = null;
            string readerClassName = m_Configuration.ReaderClass;
            if (!string.IsNullOrEmpty(readerClassName))
            {
                Type readerType = Type.GetType(readerClassName);
                if (readerType != null)
                {
                    try
                    {
                        reader = (Reader)Activator.CreateInstance(readerType, m_Configuration);
                    }
                    catch (TargetInvocationException tie)
                    {
                        if (tie.InnerException != null)
                        {
                            throw tie.InnerException;
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }
            return reader;
        }

        /// <summary>
        /// Gets the gateway instance.
        /// </summary>
        /// <returns>
        /// Instance of gateway object.
        /// </returns>
        public IGateway BuildGateway()
        {
            IGateway gateway = null;

            KeyFieldResolver resolver = BuildKeyFieldResolver();
            IGatewayResolver referenceResolver = BuildDefaultReferenceResolver();

            string gatewayClassName = m_Configuration.GatewayClass;
            if (!string.IsNullOrEmpty(gatewayClassName))
            {
                Type gatewayType = Type.GetType(gatewayClassName);
                if (gatewayType != null)
                {
                    try
                    {
                        // A gateway type must have a constructor taking portal, configuration,
                        // reference resolver and item resolver in that order.
                        gateway = (IGateway)Activator.CreateInstance(gatewayType, m_Portal, m_Configuration, referenceResolver, resolver);
                    }
                    catch (TargetInvocationException tie)
                    {
                        if (tie.InnerException != null)
                        {
                            throw tie.InnerException;
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
            }

            // Null when the class name is empty or not found; callers must handle a missing
            // gateway.
            return gateway;
        }
    }
}

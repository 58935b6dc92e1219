/*
 * Imports sales quotes and translates SalesDocument_Summary_Dimension_ID from a dimension code to
 * an id. The code lookup is rebuilt at the start of every ImportItems call, so it reflects the
 * dimensions that exist at that point. Every other property goes through the base handling
 * unchanged.
 */
using System.Xml.Linq;

using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    public class SalesOffersGateway : SalesDocumentAndPositionAndPositionsGateway, IGateway
    {
        private KeyFieldTableResolver m_Codes;

        public SalesOffersGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Sales.Objects.Quote.Guid;
        }

        protected override void ImportItems(XDocument XMLData)
        {
            // Quote rows give dimension codes, so lookups are keyed on Dimension_Code.
            m_Codes = new KeyFieldTableResolver(m_Portal, "Dimension_Code");

            // Loads only the dimensions whose Dimension_BOID matches the item id of a fixed GUID.
            // That id is spliced into the filter as text.
            m_Codes.Initialize("terpDimensions", "Dimension_ID", "Dimension_BOID=" + m_Portal.GetItemIDbyGUID("41fe81ff-a0c9-4f9b-a761-cf5be38256cb"));

            base.ImportItems(XMLData);
        }

        protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
        {
            if (prop.Name == "SalesDocument_Summary_Dimension_ID")
            {
                ItemUniqueId dimensionID = m_Codes.ResolveID(new string[] { value });
                // An unknown code skips the property entirely, leaving it unset rather than
                // raising an error.
                if (dimensionID != null)
                {
                    value = dimensionID.Id.ToString();

                    base.SetProperty(bItem, prop, value);
                }
            }
            else
            {
                base.SetProperty(bItem, prop, value);
            }
        }       
    }
}

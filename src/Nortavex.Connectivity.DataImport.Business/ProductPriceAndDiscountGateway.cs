/*
 * Base class for gateways that import price or discount records (terpDiscounts rows of the
 * business object passed in) and decide what happens to records already in place for the same
 * product variant. The mode is read from the PriceAndDiscountImportMode configuration element and
 * written back with the settings. The base Gateway saves each imported record first. In
 * ReplaceExisting or DeactivateExisting mode, the still-valid records of its product variant are
 * then queued for deletion or closed as of today, once per variant for the lifetime of the
 * gateway.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Portal = OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class ProductPriceAndDiscountGateway : Gateway
    {
        private const string PriceAndDiscountImportModeElementName = "PriceAndDiscountImportMode";

        protected enum PriceAndDiscountImportMode : byte
        {
            ImportNew,
            ReplaceExisting,
            DeactivateExisting,
        }

        protected readonly PriceAndDiscountImportMode priceAndDiscountImportMode;
        /// <summary>
        /// Product variants whose existing records were already handled. Later records for the same
        /// variant in this gateway are imported without touching existing records again.
        /// </summary>
        protected HashSet<long> updatedProductVariantIds = new HashSet<long>();

        public ProductPriceAndDiscountGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver, String boGuid)
            : base(p, config, resolver, itemResolver)
        {
            // Every imported record is created as new; existing records are matched by product
            // variant further on instead.
            if (config.Option != ImportOption.CreateAlways)
            {
                throw new ArgumentException("The only supported option should be [CreateAlways]");
            }

            priceAndDiscountImportMode = PriceAndDiscountImportMode.ImportNew;
            var xImportMode = config.GatewayElement.Element(PriceAndDiscountImportModeElementName);

            // Names match case-insensitively, and a missing element or unknown value leaves
            // ImportNew.
            if (xImportMode != null)
            {
                foreach (PriceAndDiscountImportMode option in Enum.GetValues(typeof(PriceAndDiscountImportMode)))
                {
                    if (String.Compare(xImportMode.Value, option.ToString(), true) == 0)
                    {
                        priceAndDiscountImportMode = option;
                    }
                }
            }

            this.m_BOGUID = boGuid;
        }

        protected override void AddSpecificConfigurationSettings(XElement gatewayElement)
        {
            base.AddSpecificConfigurationSettings(gatewayElement);
            gatewayElement.Add(new XElement(PriceAndDiscountImportModeElementName, this.priceAndDiscountImportMode.ToString()));
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            if (this.priceAndDiscountImportMode == PriceAndDiscountImportMode.DeactivateExisting)
            {
                // Example: a record imported on day D with no ValidFrom gets D+1, while the
                // records it supersedes get ValidUntil D, so the periods do not overlap.
                if (bItem.Properties["Discount_ValidFrom"].IsEmpty)
                {
                    bItem.Properties["Discount_ValidFrom"].ManagedValue = DateTime.Today.AddDays(1);
                }
            }

            base.ImportItem(bItem, values, dbs);

            if (this.priceAndDiscountImportMode == PriceAndDiscountImportMode.ImportNew)
            {
                return;
            }

            // This runs after base.ImportItem, so it reads the variant id of the record just
            // imported.
            long productVariantId = bItem.Properties["Discount_ProductVariant_ID"].ValueAsInt64;

            if (updatedProductVariantIds.Contains(productVariantId))
            {
                return;
            }

            updatedProductVariantIds.Add(productVariantId);
            IEnumerable<long> relatedBusinessItemIds = this.GetRelatedBusinessItemIds(productVariantId);

            if (!relatedBusinessItemIds.Any())
            {
                return;
            }

            if (this.priceAndDiscountImportMode == PriceAndDiscountImportMode.ReplaceExisting)
            {
                this.DeletePricesAndDiscountsToDbScript(dbs, relatedBusinessItemIds);
            }

            else if (this.priceAndDiscountImportMode == PriceAndDiscountImportMode.DeactivateExisting)
            {
                this.DeactivatePricesAndDiscountsToDbScript(dbs, relatedBusinessItemIds);
            }
        }

        protected void DeletePricesAndDiscountsToDbScript(DBScript dbs, IEnumerable<long> relatedBusinessItemIds)
        {
            // The business object id is looked up once and passed with every delete.
            long relatedBOGuidId = m_Portal.GetItemIDbyGUID(this.m_BOGUID);

            foreach (long relatedBusinessItemId in relatedBusinessItemIds)
            {
                dbs.AddDeleteItemUnchecked(relatedBusinessItemId, relatedBOGuidId);
            }
        }

        protected void DeactivatePricesAndDiscountsToDbScript(DBScript dbs, IEnumerable<long> relatedBusinessItemIds)
        {
            foreach (long relatedBusinessItemId in relatedBusinessItemIds)
            {
                BusinessItem bItem = null;

                // The item is closed in finally, so a failure while saving does not leave it open.
                try
                {
                    bItem = m_Portal.OpenItem(relatedBusinessItemId, BusinessItem.OpenStyle.OpenForWrite);
                    bItem.Properties["Discount_ValidUntil"].ManagedValue = DateTime.Today;
                    bItem.SaveAndCloseToDBScript(dbs);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(bItem);
                }
            }
        }

        protected IEnumerable<long> GetRelatedBusinessItemIds(long productVariantId)
        {
            // Selects only records of this business object that are open-ended or valid beyond the
            // current moment; records already closed are left alone.
            string sqlGetPriceAndDiscountIds = String.Format(@"SELECT Discount_ID 
FROM terpDiscounts 
WHERE Discount_ProductVariant_ID = {0}
AND Discount_BOID = {1}
AND (Discount_ValidUntil IS NULL OR Discount_ValidUntil > GETDATE())", productVariantId, m_Portal.GetItemIDbyGUID(this.m_BOGUID));

            Table relatedPricesAndDiscountsTable = m_Portal.GetTableNoCacheUpdate(sqlGetPriceAndDiscountIds);
            // The Select is lazy, so the rows are converted each time the result is enumerated.
            var selected = relatedPricesAndDiscountsTable.GetTableRows().Select(x => Convert.ToInt64(x["Discount_ID"]));
            return selected;
        }
    }
}

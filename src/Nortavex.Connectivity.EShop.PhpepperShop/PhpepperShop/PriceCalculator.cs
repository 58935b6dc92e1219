/*
 * Collects prices per product variant. PriceCalculator keeps one PriceInfo per variant id and
 * creates it on first use. Each added row goes to that PriceInfo, which sorts it by quantity and
 * date range into the base price, a scale price or a single special offer. GetPrice returns one
 * shared placeholder for variant id 0.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System;
    using System.Collections.Generic;


    #endregion

    public class PriceInfo
    {
        #region Fields

        private long m_ProductVariantId;
        /// <summary>
        /// Nullable so that the first base price is always accepted; after that, the setter only
        /// lowers it.
        /// </summary>
        private decimal? m_Price;
        private List<ScalePrice> m_ScalePrices;
        private List<SpecialOffierPrice> m_SpecialOffierPrice;

        #endregion

        #region Properties

        public decimal Price
        {
            // Reads 0 when no base price has ever been added.
            get { return m_Price ?? 0.0m; }
            private set
            {
                // Keeps the lowest base price: adding 12.50, then 10.00, then 11.00 leaves 10.00.
                if (!m_Price.HasValue || m_Price.Value > value) m_Price = value;
            }
        }

        public IList<ScalePrice> ScalePrices
        {
            get { return m_ScalePrices; }
        }

        private void AddScalePrice(decimal price, decimal quantity)
        {
            // The count is checked before adding, and a variant over the limit throws a
            // LocalizableException that names it.
            if (m_ScalePrices.Count > 10)
            {
                var ex = new LocalizableException("null", "Product [{productVariant:Short}] has more than 10 scale prices");
                ex.LocalizableMessage.SetId("productVariant", m_ProductVariantId);
                throw ex;
            }
            m_ScalePrices.Add(new ScalePrice(price, quantity));
            // Sorted by quantity through ScalePrice.CompareTo: adding quantity 50 and then
            // quantity 10 gives the order 10, 50.
            m_ScalePrices.Sort();
        }

        public IList<SpecialOffierPrice> SpecialOffierPrice
        {
            get { return m_SpecialOffierPrice; }
        }

        private void AddSpecialOfficePrice(decimal price, DateTime start, DateTime end)
        {
            // Only one special offer per variant is allowed, and a second one throws whatever its
            // dates are.
            if (m_SpecialOffierPrice.Count > 0)
            {
                var ex = new LocalizableException("EShopProductHasMultipleOfferPrices", "Product [{productVariant:Short}] has more than one special offer price");
                ex.LocalizableMessage.SetId("productVariant", m_ProductVariantId);
                throw ex;
            }
            m_SpecialOffierPrice.Add(new SpecialOffierPrice(price, start, end));
        }

        #endregion

        #region Constructors

        public PriceInfo(long productVariantId)
        {
            m_ProductVariantId = productVariantId;
            m_ScalePrices = new List<ScalePrice>();
            m_SpecialOffierPrice = new List<SpecialOffierPrice>();
        }

        /// <summary>
        /// Sets the price field directly, so this starting value skips the keep-the-lowest rule in
        /// the setter.
        /// </summary>
        public PriceInfo(long productVariantId, decimal price)
            : this(productVariantId)
        {
            m_Price = price;
        }

        #endregion

        #region Methods

        /// <summary>
        /// A negative quantity throws ArgumentException. A positive quantity with any date throws a
        /// LocalizableException. A positive quantity without dates becomes a scale price, quantity
        /// 0 with a date becomes the special offer, and quantity 0 without dates becomes the base
        /// price. For example, (9.90, 0, no dates) is a base price, (8.50, 100, no dates) is a
        /// scale price, and (7.00, 0, start and end) is an offer.
        /// </summary>
        public void AddPrice(decimal price, decimal quantity, DateTime start, DateTime end)
        {
            if (quantity < 0)
            {
                throw new ArgumentException(String.Format("Price cannot have a negative scale quantity: {0}", quantity));
            }
            // default(DateTime) means no date, so setting either the start or the end alone makes
            // a price limited in time.
            if (quantity > 0 && (start != default(DateTime) || end != default(DateTime)))
            {
                var ex = new LocalizableException("EShopProductHasLimitedInTimeScalePrice", "Product [{productVariant:Short}] has a scale price limited in time.");
                ex.LocalizableMessage.SetId("productVariant", m_ProductVariantId);
                throw ex;
            }

            if (quantity > 0)
            {
                AddScalePrice(price, quantity);
            }
            else if (start != default(DateTime) || end != default(DateTime))
            {
                AddSpecialOfficePrice(price, start, end);
            }
            else
            {
                Price = price;
            }
        }

        #endregion
    }

    /// <summary>
    /// Ordered by quantity alone. Comparing with null, or with any object that is not a ScalePrice,
    /// returns 1.
    /// </summary>
    public class ScalePrice : IComparable
    {
        #region Properties

        public decimal Price
        {
            get;
            private set;
        }

        public decimal Quantity
        {
            get;
            private set;
        }

        #endregion

        #region Constructors

        public ScalePrice(decimal price, decimal quantity)
        {
            Price = price;
            Quantity = quantity;
        }

        #endregion

        #region Methods

        public int CompareTo(object obj)
        {
            var scalePrice = obj as ScalePrice;
            if (scalePrice == null) return 1;
            return Quantity.CompareTo(scalePrice.Quantity);
        }        

        #endregion
    }

    /// <summary>
    /// Value holder for the special offer; the constructor's discount argument is stored as Price.
    /// </summary>
    public class SpecialOffierPrice
    {
        #region Properties

        public decimal Price
        {
            get;
            private set;
        }

        public DateTime Start
        {
            get;
            private set;
        }

        public DateTime End
        {
            get;
            private set;
        }

        #endregion

        #region Constructors

        public SpecialOffierPrice(decimal discount, DateTime startAction, DateTime endAction)
        {
            Price = discount;
            Start = startAction;
            End = endAction;
        }

        #endregion
    }

    public class PriceCalculator : IPriceCalculator
    {
        #region Fields

        private Dictionary<long, PriceInfo> m_Prices;
        /// <summary>
        /// Static placeholder with price -1 that is returned for variant id 0. All calculators
        /// share this one instance.
        /// </summary>
        private static readonly PriceInfo ParentProductPrice = new PriceInfo(0, -1.0m);

        #endregion

        #region Constructors

        public PriceCalculator()
        {
            m_Prices = new Dictionary<long, PriceInfo>();
        }

        #endregion        

        #region Methods

        public void AddPrice(long productVariantId, decimal price, decimal quantity, DateTime start, DateTime end)
        {
            PriceInfo current = null;
            // The entry is created on the first price for a variant, so Contains turns true after
            // the first AddPrice call.
            if (!m_Prices.ContainsKey(productVariantId))
            {
                current = new PriceInfo(productVariantId);
                m_Prices.Add(productVariantId, current);
            }
            else
            {
                current = m_Prices[productVariantId];
            }
            current.AddPrice(price, quantity, start, end);
        }

        public bool Contains(long productVariantId)
        {
            return m_Prices.ContainsKey(productVariantId);
        }

        public PriceInfo GetPrice(long productVariantId)
        {
            // Id 0 gets the placeholder without any AddPrice call. Any other id that was never
            // added makes the dictionary throw KeyNotFoundException, so check Contains first.
            if (productVariantId == 0) return ParentProductPrice;
            return m_Prices[productVariantId];
        }

        #endregion
    }
}

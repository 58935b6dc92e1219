using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Common
{
    /// <summary>
    /// Aggregates variants into a parent: ActiveFrom only moves earlier, ActiveUntil only later,
    /// IsActive stays true once set.
    /// </summary>
    public class ParentProductInfo
    {
        private long m_ProductId;
        private DateTime? m_ActiveFrom;
        private DateTime? m_ActiveTo;
        private bool m_IsActive;
        private long m_TaxCodeId;

        public ParentProductInfo(long productId)
        {
            this.m_ProductId = productId;
        }

        /// <summary>
        /// Returns the default DateTime when never set.
        /// </summary>
        public DateTime ActiveFrom
        {
            get
            {
                if (m_ActiveFrom.HasValue)
                {
                    return m_ActiveFrom.Value;
                }
                return default(DateTime);
            }
            set
            {
                if (m_ActiveFrom.HasValue)
                {
                    // Keeps the earliest start among the variants.
                    if (m_ActiveFrom > value)
                    {
                        this.m_ActiveFrom = value;
                    }
                }
                else
                {
                    this.m_ActiveFrom = value;
                }
            }
        }

        public DateTime ActiveUntil
        {
            get
            {
                if (m_ActiveTo.HasValue)
                {
                    return m_ActiveTo.Value;
                }
                return default(DateTime);
            }
            set
            {
                if (this.m_ActiveTo.HasValue)
                {
                    // Keeps the latest end among the variants.
                    if (this.m_ActiveTo < value)
                    {
                        this.m_ActiveTo = value;
                    }
                }
                else
                {
                    this.m_ActiveTo = value;
                }
            }
        }

        public bool IsActive
        {
            get { return m_IsActive; }
            set { m_IsActive = m_IsActive || value; } //only marked as enabled if at aleast one variant is in the configured time frame
        }

        public decimal Price
        {
            get
            {
                //the parent object is not required to have a correct price. the variant must have it (correct) and return only it gets the request by the shop.
                //If the parent price is -1, then the shop interface will only display the variant price in overview tables
                return -1;
            }
        }
    }

    /// <summary>
    /// Parent info keyed by product id; adding a duplicate id throws, and an unknown id throws on
    /// lookup.
    /// </summary>
    public class ParentProducts
    {
        private Dictionary<long, ParentProductInfo> m_ProductInfos;

        public ParentProducts()
        {
            this.m_ProductInfos = new Dictionary<long, ParentProductInfo>();
        }

        public void Add(long productId, ParentProductInfo productInfo)
        {
            this.m_ProductInfos.Add(productId, productInfo);
        }

        public bool Contains(long productId)
        {
            return this.m_ProductInfos.ContainsKey(productId);
        }

        public ParentProductInfo GetProductInfo(long productId)
        {
            return this.m_ProductInfos[productId];
        }
    }
}

/*
 * Collects identifier codes for each product id, keeping no duplicates, and returns them as one
 * comma-separated string. Codes are keyed by productId only.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System;
    using System.Collections.Generic;
    using System.Linq;


    #endregion

    public class ProductIdentifiers
    {
        #region Fields

        private Dictionary<long, HashSet<string>> m_ProductIdentifiers;

        #endregion

        #region Constructors

        public ProductIdentifiers()
        {
            m_ProductIdentifiers = new Dictionary<long, HashSet<string>>();
        }

        #endregion        

        #region Methods

        public void Add(long productId, long productVariantId, string value)
        {
            // Null and empty codes are rejected. Commas are rejected because GetIdentifiers joins
            // codes with commas, so a comma inside a code would split it into two.
            if (string.IsNullOrEmpty(value))
            {
                throw new ArgumentException("Empty product identifier code");
            }
            if (value.Contains(','))
            {
                throw new ArgumentException(String.Format("Invalid product identifier code: {0}", value));
            }
            if (!Contains(productId))
            {
                var h = new HashSet<string>();
                m_ProductIdentifiers.Add(productId, h);
                // Adding codes A, B and then A again keeps two codes, because the HashSet ignores
                // the repeat. The order of the joined output is not defined.
                h.Add(value);
            }
            else
            {
                m_ProductIdentifiers[productId].Add(value);
            }
        }

        public bool Contains(long productId)
        {
            return m_ProductIdentifiers.ContainsKey(productId);
        }

        public string GetIdentifiers(long productId)
        {
            // An unknown product id throws KeyNotFoundException, so check Contains before calling.
            return String.Join(",", m_ProductIdentifiers[productId]);
        }

        #endregion
    }
}

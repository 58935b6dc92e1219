/*
 * Immutable pair of company and company-site ids in which a site id requires a company id, so
 * CompanySite(0, 4) throws.
 */
using System;

namespace Nortavex.Business.Projections
{
    public struct CompanySite
    {
        public CompanySite(long companyId, long companySiteId)
        {
            if (companySiteId != 0 && companyId == 0)
            {
                throw new ArgumentException("Company is required if company site is defined");
            }

            this.CompanyId = companyId;
            this.CompanySiteId = companySiteId;
        }

        public static readonly CompanySite Empty = new CompanySite(0, 0);
        public long CompanyId { get; }
        public long CompanySiteId { get; }

        /// <summary>
        /// Tests only the site id, so CompanySite(5, 0) counts as empty; default(CompanySite) skips
        /// the constructor and equals Empty.
        /// </summary>
        public bool IsEmpty => this.CompanySiteId == 0;
    }
}

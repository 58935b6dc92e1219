/*
 * Holds the scope for warehouse queries and turns each part into an SQL fragment. Each fragment
 * begins with AND, or is an empty string when that part is unset, so it can be appended after any
 * WHERE clause.
 */
using System.Linq;

namespace Nortavex.Business.Warehouse.Planning
{
    public class RepositoryFilter
    {
        public System.Collections.Generic.IEnumerable<long> ProductVariantId { get; set; }

        public long CompanyId { get; set; }

        public long CompanySiteId { get; set; }

        public long WarehouseId { get; set; }

        public string GetProductVariantSqlCondition(string column)
        {
            // A null or empty id list adds no condition at all, rather than an empty IN list.
            if (this.ProductVariantId == null || this.ProductVariantId.Any() == false)
            {
                return string.Empty;
            }

            return " AND " + column + " IN (" + string.Join(",", this.ProductVariantId) + ")";
        }

        public string GetCompanySqlCondition(string column)
        {
            return this.GetSqlCondition(this.CompanyId, column);
        }

        public string GetCompanySiteSqlCondition(string column)
        {
            return this.GetSqlCondition(this.CompanySiteId, column);
        }

        public string GetWarehouseSqlCondition(string column)
        {
            return this.GetSqlCondition(this.WarehouseId, column);
        }

        /// <summary>
        /// An id of 0 means no restriction; for example, WarehouseId 7 on a column W gives " AND W
        /// = (7)".
        /// </summary>
        private string GetSqlCondition(long id, string column)
        {
            if (id == 0)
            {
                return string.Empty;
            }

            return $" AND {column} = ({id})";
        }
    }
}

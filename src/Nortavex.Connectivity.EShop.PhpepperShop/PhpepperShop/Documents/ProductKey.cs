/*
 * Identity of an exported item: the variant id when one is given, otherwise the product id, with
 * equality and hashing based only on that id.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    public class ProductKey
    {
        public long ItemId { get; private set; }

        public ProductKey(long itemId)
        {
            ItemId = itemId;
        }

        public ProductKey(long productId, long productVariantId)
        {
            // A variant id of 0 means no variant; e.g. (12, 0) gives 12 and (12, 34) gives 34.
            ItemId = productVariantId != 0 ? productVariantId : productId;
        }

        public override int GetHashCode()
        {
            return ItemId.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            var other = obj as ProductKey;
            if (other == null)
            {
                return false;
            }
            return this.ItemId == other.ItemId;
        }
    }
}

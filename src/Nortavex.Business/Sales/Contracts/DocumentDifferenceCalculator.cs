/*
 * Computes a prorated difference between two versions of a contract document. Each version's flat
 * item list is rebuilt into a tree of sum nodes whose leaves are products and discounts. The two
 * trees are walked in parallel: sum nodes are paired by position, and leaves are paired greedily
 * by product identity and closeness. The output is a new tree holding only the lines that were
 * added, removed or changed, with every amount scaled by the affected share of the period.
 * Cancellation reuses the same walk against a copy of the tree that has no leaves, and the helpers
 * can negate, print and total a resulting tree.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Holds no state between calls apart from the two injected services, so one instance can serve
    /// several calculations in sequence.
    /// </summary>
    public class DocumentDifferenceCalculator
    {
        /// <summary>
        /// Source of the flat item lists, keyed by document id; both public difference methods read
        /// from it before building trees.
        /// </summary>
        private IContractVersionRepository Repository { get; }

        /// <summary>
        /// Applied to every prorated price and discount amount; each rounding uses the Value of its
        /// result.
        /// </summary>
        private IRoundingRule PriceRoundingRule { get; }

        public DocumentDifferenceCalculator(IContractVersionRepository repository, IRoundingRule priceRoundingRule)
        {
            Repository = repository;
            PriceRoundingRule = priceRoundingRule;
        }

        /// <summary>
        /// The first document is treated as the new version and the second as the previous one:
        /// unmatched leaves of the first are added with a positive factor, and unmatched leaves of
        /// the second are added with a negative one. totalDurationDays must be nonzero, because
        /// decimal division by zero throws.
        /// </summary>
        public DocumentSumItem CreateDifference(long firstDocumentId, long secondDocumentId, int totalDurationDays,
            int affectedDurationDays)
        {
            // Both lists are materialised because BuildTree enumerates its input several times.
            var items1 = Repository.LoadItems(firstDocumentId).ToList();
            var items2 = Repository.LoadItems(secondDocumentId).ToList();

            var tree1 = BuildTree(items1);
            var tree2 = BuildTree(items2);

            // Share of the period the change applies to, e.g. 15 affected of 30 total days gives
            // 0.5, which halves every difference amount.
            var adjustmentFactor = affectedDurationDays / (decimal)totalDurationDays;

            // Only this root receives a DocumentId; nested change nodes and difference leaves keep
            // 0.
            var difference = new DocumentSumItem { DocumentId = firstDocumentId };
            ProcessNodes(tree1, tree2, difference, adjustmentFactor);

            return difference;
        }

        /// <summary>
        /// Produces the reversal of a whole document for the affected share of its period: every
        /// leaf comes out with its amount negated and prorated.
        /// </summary>
        public DocumentSumItem CreateCancellationDifference(ContractDebtorDocumentInfo document, int totalDurationDays, int affectedDurationDays)
        {
            var items1 = Repository.LoadItems(document.DocumentId).ToList();
            // The second tree keeps every sum node but drops every leaf, so both trees have the
            // same node shape and the positional pairing in ProcessNodes cannot fail on counts.
            var items2 = Repository.LoadItems(document.DocumentId).Where(item => !item.IsLeaf).ToList();

            var tree1 = BuildTree(items1);
            var tree2 = BuildTree(items2);

            var adjustmentFactor = affectedDurationDays / (decimal)totalDurationDays;

            var difference = new DocumentSumItem {DocumentId = document.DocumentId};
            // Arguments are swapped relative to CreateDifference: the leafless tree is the new
            // side. No leaf on the real side can find a match, so each one is emitted through the
            // unmatched path with -factor.
            ProcessNodes(tree2, tree1, difference, adjustmentFactor);

            return difference;
        }

        /// <summary>
        /// Negates amounts in place across a whole subtree: product prices and discount amounts.
        /// Quantities and percentages are left unchanged. Any other leaf type passes through
        /// untouched.
        /// </summary>
        public void InvertAmounts(DocumentItem item)
        {
            var product = item as DocumentProductItem;
            if (product != null)
            {
                product.Price = -product.Price;
                return;
            }
            var discount = item as DocumentBaseDiscountItem;
            if (discount != null)
            {
                discount.Amount = -discount.Amount;
                return;
            }
            var documentSumItem = item as DocumentSumItem;
            if (documentSumItem != null)
            {
                foreach (var child in documentSumItem.ChildItems)
                {
                    InvertAmounts(child);
                }
            }
        }

        /// <summary>
        /// Rebuilds the hierarchy from ParentId links under a synthetic root. Items with ParentId 0
        /// become top-level children. Siblings are sorted by NodeOrder, which later decides how sum
        /// nodes are paired by position.
        /// </summary>
        private DocumentSumItem BuildTree(IEnumerable<DocumentItem> items)
        {
            // The lookup returns an empty sequence for ids that have no children, so the Any check
            // is enough to skip leaves.
            var childMap = items.ToLookup(i => i.ParentId);
            foreach (var parent in items)
            {
                // Any item that has children must be a DocumentSumItem; otherwise the cast throws
                // InvalidCastException.
                if (childMap[parent.Id].Any())
                {
                    ((DocumentSumItem)parent).AddRange(childMap[parent.Id].OrderBy(i => i.NodeOrder));
                }
            }
            // The root is never part of the input and keeps the default Id 0.
            var root = new DocumentSumItem();
            root.AddRange(childMap[0].OrderBy(i => i.NodeOrder));

            // Walks the finished tree and records each id. A repeated id throws, and the size of
            // the set is then compared with the input count.
            var itemIds = new HashSet<long>();
            AssertTree(root, itemIds);

            // The root's own id is in the set, hence the minus one. Items that cannot be reached
            // from ParentId 0, for example a group whose parents form a loop or point to a missing
            // id, leave the counts unequal and cause this exception.
            if ((itemIds.Count - 1) != items.Count())
            {
                throw new InvalidOperationException(
                    $"Not all item have been added to the tree. Total items {items.Count()}, tree items {itemIds.Count - 1}");
            }

            return root;
        }

        /// <summary>
        /// Depth-first visit that registers the node itself and then each child. Leaves are
        /// registered directly, and sum nodes recurse.
        /// </summary>
        private void AssertTree(DocumentSumItem node, HashSet<long> itemIds)
        {
            AsserItemAddedToTree(node, itemIds);

            foreach (var child in node.ChildItems)
            {
                if (child.IsLeaf)
                {
                    AsserItemAddedToTree(child, itemIds);
                }
                else
                {
                    AssertTree((DocumentSumItem)child, itemIds);
                }
            }

        }

        /// <summary>
        /// HashSet.Add returns false for an id seen before, so a duplicate Id anywhere in the tree,
        /// including an item with Id 0 clashing with the root, throws here.
        /// </summary>
        private static void AsserItemAddedToTree(DocumentItem item, HashSet<long> itemIds)
        {
            if (!itemIds.Add(item.Id))
            {
                throw new InvalidOperationException($"Item with id {item.Id} has alread been added to the tree");
            }
        }

        /// <summary>
        /// Compares the children of two paired sum nodes and appends the result to difference.
        /// Leaves go through ProcessLeaves; child sum nodes are paired index by index and recursed
        /// into.
        /// </summary>
        private void ProcessNodes(DocumentSumItem item1, DocumentSumItem item2, DocumentSumItem difference, decimal factor)
        {
            var leaves1 = item1.ChildItems.Where(i => i.IsLeaf).ToList();
            var leaves2 = item2.ChildItems.Where(i => i.IsLeaf).ToList();

            // AddRange enumerates the lazy ProcessLeaves iterator right away, so the matching runs
            // at this point.
            difference.AddRange(ProcessLeaves(leaves1, leaves2, factor));

            // The casts hold because only DocumentSumItem reports IsLeaf as false.
            var nodes1 = item1.ChildItems.Where(i => !i.IsLeaf).Select(i => (DocumentSumItem)i).ToList();
            var nodes2 = item2.ChildItems.Where(i => !i.IsLeaf).Select(i => (DocumentSumItem)i).ToList();

            // Pairing is purely positional, so both sides must have the same number of child sum
            // nodes; otherwise the whole calculation stops with a localizable error.
            if (nodes1.Count != nodes2.Count)
            {
                var message = new LocalizableMessage("CreateDifferentialInvoice.DifferentNumberOfNodeElements",
                    "Difference number of nodes in parent nodes [{item1}] / [{item2}]: [{count1}] and [{count2}]");
                message.SetString("item1", item1.Name);
                message.SetString("item2", item2.Name);
                message.SetInt32("count1", nodes1.Count);
                message.SetInt32("count2", nodes2.Count);

                throw new LocalizableException(message);
            }

            // Nodes are paired in NodeOrder order; names are not compared, and the change node
            // takes the name from the first side.
            for (int index = 0; index < nodes1.Count; index++)
            {
                var node1 = nodes1[index];
                var node2 = nodes2[index];
                var change = new DocumentSumItem { Name = node1.Name};
                ProcessNodes(node1, node2, change, factor);

                // Subtrees without any difference are dropped, so unchanged branches do not appear
                // in the output. A child that contains only non-empty grandchildren still counts
                // as non-empty.
                if (!change.IsEmpty)
                {
                    difference.Add(change);
                }
            }

        }

        /// <summary>
        /// Greedy matching: each leaf of the first list, in order, takes the best still-free leaf
        /// of the second. Matched pairs yield zero, one or two difference lines. Leftovers of the
        /// first list are added with factor, and leftovers of the second list with -factor.
        /// </summary>
        private IEnumerable<DocumentItem> ProcessLeaves(IEnumerable<DocumentItem> leaves1, IEnumerable<DocumentItem> leaves2, decimal factor)
        {
            var comparer = new VersionItemComparer();
            // Ids of second-side leaves already consumed, so each one is matched at most once.
            // This relies on ids being unique, which BuildTree enforces.
            var matchedLeaves2 = new HashSet<long>();
            foreach (var leaf1 in leaves1)
            {
                // The Where clause is lazy, but GetBestMatch materialises it immediately, so it
                // sees the current contents of matchedLeaves2.
                var match = GetBestMatch(comparer, leaf1, leaves2.Where(i => !matchedLeaves2.Contains(i.Id)));
                if (match == null)
                {
                    // No counterpart was found, so the whole leaf counts as new. Unsupported leaf
                    // types always reach CreateLeafDifference and throw there, because
                    // IsMatchByProduct never matches them.
                    yield return CreateLeafDifference(leaf1, factor);
                }
                else
                {
                    matchedLeaves2.Add(match.Id);

                    // The cast of match to the same type holds because IsMatchByProduct only pairs
                    // items of the same concrete type.
                    var product = leaf1 as DocumentProductItem;
                    if (product != null)
                    {
                        foreach (var difference in CreateDifference(product, (DocumentProductItem)match, factor))
                        {
                            yield return difference;
                        }
                        continue;
                    }
                    var discount = leaf1 as DocumentDiscountItem;
                    if (discount != null)
                    {
                        foreach (var difference in CreateDifference(discount, (DocumentDiscountItem)match, factor))
                        {
                            yield return difference;
                        }
                        continue;
                    }
                    var documentDiscount = leaf1 as DocumentDocumentDiscountItem;
                    if (documentDiscount != null)
                    {
                        foreach (var difference in CreateDifference(documentDiscount, (DocumentDocumentDiscountItem)match, factor))
                        {
                            yield return difference;
                        }
                        continue;
                    }
                    throw new NotImplementedException($"Type {leaf1.GetType()} is not supported");

                }
            }
            // Second-side leaves that nothing claimed count as removed, so their amounts are
            // prorated with the sign flipped.
            foreach (var leaf2 in leaves2.Where(i => !matchedLeaves2.Contains(i.Id)))
            {
                yield return CreateLeafDifference(leaf2, -factor);
            }
        }


        /// <summary>
        /// Candidates must pass IsMatchByProduct. With none the result is null, and with exactly
        /// one it is returned without computing a distance.
        /// </summary>
        private DocumentItem GetBestMatch(VersionItemComparer comparer, DocumentItem leaf1, IEnumerable<DocumentItem> leaves2)
        {
            var intersection = leaves2.Where(i => comparer.IsMatchByProduct(leaf1, i)).ToList();

            if (intersection.Count < 2)
            {
                return intersection.FirstOrDefault();
            }
            // Ranks candidates by their relative distance to leaf1. OrderBy is stable, so ties go
            // to the candidate that comes first in NodeOrder.
            return intersection.OrderBy(i => comparer.GetDistance(i, leaf1)).FirstOrDefault();
        }

        /// <summary>
        /// Turns an unmatched leaf into a full prorated line, dispatching on its concrete type; the
        /// sign of factor decides whether it is an addition or a removal.
        /// </summary>
        private DocumentItem CreateLeafDifference(DocumentItem item, decimal factor)
        {
            var product = item as DocumentProductItem;
            if (product != null) return CreateDifference(product, factor);
            var discount = item as DocumentDiscountItem;
            if (discount != null) return CreateDifference(discount, factor);
            var documentDiscount = item as DocumentDocumentDiscountItem;
            if (documentDiscount != null) return CreateDifference(documentDiscount, factor);
            throw new NotImplementedException($"Type {item.GetType()} is not supported");
        }

        private DocumentProductItem CreateDifference(DocumentProductItem item, decimal factor)
        {
            var differentialItem = item.Clone();
            ResetStructureId(differentialItem);
            // Only the price is prorated and the quantity is kept, e.g. price 100 with factor -0.5
            // gives a line priced -50 for the original quantity.
            differentialItem.Price = PriceRoundingRule.Round(item.Price * factor).Value;
            return differentialItem;
        }

        /// <summary>
        /// Yields lines that turn previousItem into item for the prorated period. If all compared
        /// fields are equal, nothing is yielded.
        /// </summary>
        private IEnumerable<DocumentProductItem> CreateDifference(DocumentProductItem item, DocumentProductItem previousItem, decimal factor)
        {
            if (item.Equals(previousItem))
            {
                yield break;
            }

            // When the unit terms are unchanged, only the quantity delta is billed. For example,
            // quantities 5 against 3, price 100 and factor 0.25 give quantity 2 at price 25;
            // quantities 3 against 5 give quantity 2 at price -25.
            if (item.Price == previousItem.Price && item.DiscountPercent == previousItem.DiscountPercent)
            {
                var differentialItem = item.Clone();
                ResetStructureId(differentialItem);
                // Quantity stays positive while the sign travels in the price. If the quantities
                // are equal but ProductId differs, the sign is 0 and the line carries quantity 0.
                differentialItem.Quantity = Math.Abs(item.Quantity - previousItem.Quantity);
                differentialItem.Price = PriceRoundingRule.Round(item.Price * factor * Math.Sign(item.Quantity - previousItem.Quantity)).Value;
                yield return differentialItem;
            }
            else // Changed price or discount => remove old item, add new one
            {
                // Reversal of the old line: its own quantity at a negated prorated price, followed
                // by the new line at a positive prorated price.
                var old = previousItem.Clone();
                ResetStructureId(old);
                old.Price = PriceRoundingRule.Round(-previousItem.Price * factor).Value;
                yield return old;

                var differentialItem = item.Clone();
                ResetStructureId(differentialItem);
                differentialItem.Price = PriceRoundingRule.Round(item.Price * factor).Value;
                yield return differentialItem;
            }
        }

        /// <summary>
        /// Unmatched discount: the full amount is prorated and the percent is cleared, so the line
        /// is a fixed amount.
        /// </summary>
        private DocumentDiscountItem CreateDifference(DocumentDiscountItem item, decimal factor)
        {
            var differentialItem = item.Clone();
            PrepareDiscountDifferentialItem(differentialItem, PriceRoundingRule.Round(differentialItem.Amount * factor).Value);
            return differentialItem;
        }

        /// <summary>
        /// Matched discounts yield the prorated change in amount, e.g. -20 against -10 with factor
        /// 0.5 gives -5. If only the percent differs, the amount change is 0.
        /// </summary>
        private IEnumerable<DocumentDiscountItem> CreateDifference(DocumentDiscountItem item, DocumentDiscountItem previousItem, decimal factor)
        {
            if (item.Equals(previousItem))
            {
                yield break;
            }
            var differentialItem = item.Clone();
            PrepareDiscountDifferentialItem(differentialItem, PriceRoundingRule.Round((item.Amount - previousItem.Amount) * factor).Value);
            yield return differentialItem;
        }

        private DocumentDocumentDiscountItem CreateDifference(DocumentDocumentDiscountItem item, decimal factor)
        {
            var differentialItem = item.Clone();
            PrepareDiscountDifferentialItem(differentialItem, PriceRoundingRule.Round(differentialItem.Amount * factor).Value);
            return differentialItem;
        }

        /// <summary>
        /// Same as the plain discount case; matching has already required an equal ProductGroupId,
        /// so the comparison here concerns the amounts and percents.
        /// </summary>
        private IEnumerable<DocumentDocumentDiscountItem> CreateDifference(DocumentDocumentDiscountItem item, DocumentDocumentDiscountItem previousItem, decimal factor)
        {
            if (item.Equals(previousItem))
            {
                yield break;
            }
            var differentialItem = item.Clone();
            PrepareDiscountDifferentialItem(differentialItem, PriceRoundingRule.Round((item.Amount - previousItem.Amount )* factor).Value);
            yield return differentialItem;
        }

        /// <summary>
        /// Difference discounts carry only a fixed amount. Percent is set to 0 so that the line is
        /// not read as a percentage of the base again, and the ids are cleared as for products.
        /// </summary>
        private void PrepareDiscountDifferentialItem(DocumentBaseDiscountItem differentialItem, decimal amount)
        {
            ResetStructureId(differentialItem);
            differentialItem.Percent = 0;
            differentialItem.Amount = amount;
        }

        /// <summary>
        /// Renders a tree as indented text, one item per line, using each item's ToString.
        /// </summary>
        public string TraceVersionDifference(DocumentSumItem node)
        {
            var sb = new StringBuilder();
            TraceVersionDifference(node, sb, 0);
            return sb.ToString();
        }

        /// <summary>
        /// Leaves are written at their parent's indentation, and child sum nodes are indented two
        /// more spaces.
        /// </summary>
        private void TraceVersionDifference(DocumentSumItem node, StringBuilder sb, int indent)
        {
            sb.Append(' ', indent);
            sb.AppendLine(node.ToString());
            foreach (var child in node.ChildItems)
            {
                if (child.IsLeaf)
                {
                    sb.Append(' ', indent);
                    sb.AppendLine(child.ToString());
                }
                else
                {
                    TraceVersionDifference((DocumentSumItem)child, sb, indent + 2);
                }
            }
        }

        /// <summary>
        /// Sums a tree recursively. Each product line is rounded on its own, and discount amounts
        /// are added as stored with their sign. Leaves of any other type add nothing.
        /// </summary>
        public decimal CalculateTotalAmount(DocumentSumItem node)
        {
            var amount = default(decimal);
            foreach (var child in node.ChildItems)
            {
                if (child.IsLeaf)
                {
                    var product = child as DocumentProductItem;
                    if (product != null)
                    {
                        // Quantity times price, reduced by the discount percent, e.g. 3 × 10 with
                        // 10 % gives 27 before rounding.
                        amount += PriceRoundingRule.Round(product.Quantity * product.Price * (1 - product.DiscountPercent/100)).Value;
                    }
                    else
                    {
                        var discount = child as DocumentBaseDiscountItem;
                        if (discount != null)
                        {
                            amount += discount.Amount;
                        }
                    }
                }
                else
                {
                    amount += CalculateTotalAmount((DocumentSumItem)child);
                }
            }
            return amount;
        }

        /// <summary>
        /// Decides which previous-version leaf may stand in for a current one, and how close the
        /// two are.
        /// </summary>
        private class VersionItemComparer
        {
            /// <summary>
            /// Products match on variant, financial account and tax code. Any plain discount
            /// matches any plain discount. Document discounts match on product group. Mixed or
            /// unknown types never match.
            /// </summary>
            public bool IsMatchByProduct(DocumentItem x, DocumentItem y)
            {
                var product1 = x as DocumentProductItem;
                if (product1 != null)
                {
                    var product2 = y as DocumentProductItem;
                    if (product2 == null)
                    {
                        return false;
                    }

                    return product1.ProductVariantId == product2.ProductVariantId
                        && product1.FinancialAccountID == product2.FinancialAccountID
                        && product1.TaxCodeId == product2.TaxCodeId;
                }
                if (x is DocumentDiscountItem)
                {
                    return y is DocumentDiscountItem;
                }
                var documentDiscount1 = x as DocumentDocumentDiscountItem;
                if (documentDiscount1 != null)
                {
                    var documentDiscount2 = y as DocumentDocumentDiscountItem;
                    if (documentDiscount2 == null)
                    {
                        return false;
                    }

                    return documentDiscount1.ProductGroupId == documentDiscount2.ProductGroupId;
                }

                return false;
            }

            /// <summary>
            /// Throws ArgumentException for items that do not match. A lower value means a closer
            /// match.
            /// </summary>
            public double GetDistance(DocumentItem x, DocumentItem y)
            {
                if (!IsMatchByProduct(x, y))
                {
                    throw new ArgumentException();
                }

                var product1 = x as DocumentProductItem;
                if (product1 != null)
                {
                    var product2 = y as DocumentProductItem;
                    if (product2 != null)
                    {
                        // Relative quantity change plus relative price change, measured against y.
                        // The divisors are floored at 1 so that zero or negative values cannot
                        // divide by zero. Example: y has quantity 10 and price 50, and x has
                        // quantity 5 and price 50; the distance is 0.5.
                        return Math.Abs((double)((product1.Quantity - product2.Quantity)/Math.Max(product2.Quantity, 1))) + Math.Abs((double)((product1.Price- product2.Price)/ Math.Max(product2.Price, 1)));
                    }
                }
                else
                {
                    var discount1 = x as DocumentDiscountItem;
                    if (discount1 != null)
                    {
                        var discount2 = y as DocumentDiscountItem;
                        if (discount2 != null)
                        {
                            // Plain and document discounts are ranked only by the absolute
                            // difference in percent; amounts are ignored.
                            return Math.Abs((double)(discount1.Percent - discount2.Percent));
                        }
                    }
                    else
                    {
                        var discount1document = x as DocumentDocumentDiscountItem;
                        if (discount1document != null)
                        {
                            var discount2document = y as DocumentDocumentDiscountItem;
                            if (discount2document != null)
                            {
                                return Math.Abs((double)(discount1document.Percent - discount2document.Percent));
                            }
                        }
                    }
                }

                throw new ArgumentException();
            }
        }

        /// <summary>
        /// Common shape of every tree item. Id and ParentId form the links used by BuildTree.
        /// </summary>
        public abstract class DocumentItem
        {
            public long Id { get; set; }
            public long DocumentId { get; set; }
            /// <summary>
            /// 0 marks a top-level item that is attached to the synthetic root.
            /// </summary>
            public long ParentId { get; set; }
            public string Name { get; set; }
            /// <summary>
            /// Sort key among siblings; for sum nodes it also fixes the positional pairing between
            /// versions.
            /// </summary>
            public double NodeOrder { get; set; }
            public virtual bool IsLeaf => true;

            public override string ToString()
            {
               return Name;
            }
        }

        /// <summary>
        /// Inner node of the tree. Its children are kept in insertion order, which BuildTree sets
        /// to NodeOrder order.
        /// </summary>
        public class DocumentSumItem : DocumentItem
        {
            private readonly List<DocumentItem> items;

            public DocumentSumItem()
            {
                items = new List<DocumentItem>();
            }

            public IEnumerable<DocumentItem> ChildItems => items;

            public void Add(DocumentItem item)
            {
                items.Add(item);
            }

            public void AddRange(IEnumerable<DocumentItem> collection)
            {
                items.AddRange(collection);
            }

            public override bool IsLeaf => false;

            /// <summary>
            /// True when the node has no children of any kind, including empty child sum nodes.
            /// </summary>
            public bool IsEmpty => !ChildItems.Any();

            public override string ToString()
            {
                return Name ?? "";
            }

            /// <summary>
            /// Any two sum nodes compare equal regardless of their children or name; the hash code
            /// still comes from the base implementation.
            /// </summary>
            public override bool Equals(object obj)
            {
                return obj is DocumentSumItem;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }
        }

        /// <summary>
        /// Shared data of both discount kinds; Amount is the value that is added to totals, and
        /// Percent is informational in the output.
        /// </summary>
        public abstract class DocumentBaseDiscountItem : DocumentItem
        {
            public decimal Percent { get; set; }
            public decimal Amount { get; set; }
            public long FinancialAccountID { get; set; }
            public long TaxCodeId { get; set; }

            public override string ToString()
            {
                if (Percent != 0)
                {
                    return $"{Name} {Amount:f2} ({Percent:f2}%)";
                }
                return $"{Name} {Amount:f2}";
            }
        }

        public class DocumentDiscountItem : DocumentBaseDiscountItem

{
            /// <summary>
            /// Compares only Percent and Amount; ids, name, account and tax code are ignored.
            /// </summary>
            public override bool Equals(object obj)
            {
                var discount = obj as DocumentDiscountItem;
                if (discount == null)
                {
                    return false;
                }

                return Percent == discount.Percent && Amount == discount.Amount;
            }


            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            /// <summary>
            /// Shallow copy; all properties are value types or strings, so the copy can be changed
            /// without affecting the source.
            /// </summary>
            public DocumentDiscountItem Clone()
            {
                return (DocumentDiscountItem) MemberwiseClone();
            }
        }

        public class DocumentDocumentDiscountItem : DocumentBaseDiscountItem
        {
            public long ProductGroupId { get; set; }

            public override string ToString()
            {
                return $"Document {base.ToString()} (product group {ProductGroupId})";
            }

            /// <summary>
            /// Like the plain discount comparison, with the product group also required to match.
            /// </summary>
            public override bool Equals(object obj)
            {
                var discount = obj as DocumentDocumentDiscountItem;
                if (discount == null)
                {
                    return false;
                }

                return Percent == discount.Percent 
                    && Amount == discount.Amount
                    && ProductGroupId == discount.ProductGroupId;
            }


            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            public DocumentDocumentDiscountItem Clone()
            {
                return (DocumentDocumentDiscountItem)MemberwiseClone();
            }

        }

        /// <summary>
        /// Priced line item. Price is per unit and DiscountPercent reduces the line in
        /// CalculateTotalAmount.
        /// </summary>
        public class DocumentProductItem : DocumentItem
        {
            public long ProductId { get; set; }
            public long ProductVariantId { get; set; }
            public decimal Price { get; set; }
            public decimal Quantity { get; set; }
            public decimal DiscountPercent { get; set; }
            public long WarehouseId { get; set; }
            public long FinancialAccountID { get; set; }
            public long TaxCodeId { get; set; }

            public override string ToString()
            {
                return
                    $"{Name}, product [{ProductId:f2}/{ProductVariantId:f2}], quantity {Quantity:f2}, price {Price:f2}, discount {DiscountPercent:f2} %";
            }

            /// <summary>
            /// Identity fields plus price, quantity and discount. Ids, name, warehouse and
            /// NodeOrder are not compared, so an item moved within the tree still counts as
            /// unchanged.
            /// </summary>
            public override bool Equals(object obj)
            {
                var product = obj as DocumentProductItem;
                if (product == null)
                {
                    return false;
                }

                return ProductId == product.ProductId
                    && ProductVariantId == product.ProductVariantId
                    && FinancialAccountID == product.FinancialAccountID
                    && TaxCodeId == product.TaxCodeId
                    && Price == product.Price
                    && Quantity == product.Quantity
                    && DiscountPercent == product.DiscountPercent;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            public DocumentProductItem Clone()
            {
                return (DocumentProductItem) MemberwiseClone();
            }
        }

        /// <summary>
        /// Difference lines are new items and must not keep the tree links or document of their
        /// source, so all three ids are zeroed.
        /// </summary>
        private void ResetStructureId(DocumentItem item)
        {
            item.Id = 0;
            item.DocumentId = 0;
            item.ParentId = 0;
        }
    }
}

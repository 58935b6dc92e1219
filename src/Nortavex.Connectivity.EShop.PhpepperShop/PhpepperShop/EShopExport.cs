/*
 * Exports one shop's catalogue data (products, categories, discounts, debtor prices, product
 * options, images, documentation and stock quantities) to the shop connector. Initialize loads
 * every source table once into the shared m_Context under string keys, fills in derived values and
 * validates the data; each Export method then reads its key back, maps each row to ShopData
 * through the repository mappings and writes it with a writer from CreateShopWriter. These writers
 * produce CSV files under Settings.ExportTestPath when that path is set, and connector writers
 * otherwise. Initialize must therefore run before any Export method. ExportProducts also stamps a
 * tracking table that ExportStockQuantities later reads and updates, so pending stock quantities
 * depend on the last product export.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.Diagnostics.Extensions;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Common;
using Nortavex.Connectivity.EShop.PhpepperShop.Documents;
using Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using Nortavex.Connectivity.EShop.PhpepperShop.Settings;
using Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities;
using Nortavex.Diagnostics;
using CancellationToken = System.Threading.CancellationToken;
using Constants = Nortavex.Business.Constants;
using Document = Nortavex.Connectivity.EShop.PhpepperShop.Documents.Document;

namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    public class EShopExport : EShopBase, IEShopExport
    {
        #region Constructor

        /// <summary>
        /// Shared state for one export run: LoadData fills it with tables and helper objects under
        /// keys such as "products" and "identifiers", and every Export method and mapping item
        /// reads from it.
        /// </summary>
        protected ExecutionContext m_Context;

        public EShopExport(long connectorId)
            : base(connectorId)
        {
            // The context starts empty and is filled only when Initialize calls LoadData.
            m_Context = new ExecutionContext();
        }

        #endregion

        #region IEShopExport Members
        public override void Initialize()
        {
            // Base initialization runs before the data load, which reads ShopId, Settings and
            // m_MappingRepository from the base class.
            base.Initialize();
            LoadData(m_Context);
        }

        /// <summary>
        /// Raised through ExportCompleted, once for each document, category, discount, debtor
        /// price, product and product option export that reaches its end. Stock quantity exports
        /// only report progress and do not raise it.
        /// </summary>
        public event EventHandler<CompletedEventArgs> OnExportCompleted;
        #endregion

        protected bool InTestMode
        {
            // Any non-null test path switches all three factory methods to file-based writers
            // under that folder.
            get { return Settings.ExportTestPath != null; }
        }

        #region Export

        public virtual void ExportProductImages()
        {
            // The dictionary comes from LoadProductImages and holds only products that have at
            // least one main or additional shop image.
            var productDocuments = (Dictionary<ProductKey, ProductDocuments>)m_Context.GetValue("productimages");

            using (var writer = CreateProductImageWriter())
            {
                // The name "ProductImage" is the event name passed with the completion arguments.
                ExportProductDocuments(productDocuments.Values, writer, new ProductImageExporter(m_Portal), "ProductImage");
            }
        }

        public virtual void ExportProductDocumentation()
        {
            var productDocuments = (Dictionary<ProductKey, ProductDocuments>)m_Context.GetValue("productdocumentation");
            // The exporter is kept in a variable because the same instance is used again below to
            // write the document list.
            var exporter = new ProductDocumentationExporter(m_Portal);

            using (var writer = CreateProductDocumentationWriter())
            {
                ExportProductDocuments(productDocuments.Values, writer, exporter, "ProductDocumentation");
            }

            // A second pass writes the document list to "set_artikel_dokumente" after the uploads.
            // This pass runs even when there are no documents, in which case only an empty flush
            // happens.
            using (var writer = CreateShopWriter("set_artikel_dokumente"))
            {
                foreach (var productDocument in productDocuments.Values)
                {
                    exporter.ExportDocumentList(productDocument, writer);
                }
                writer.Flush();
            }
        }

        protected void ExportProductDocuments(IEnumerable<ProductDocuments> allProductDocuments, ExportDocumentWriter writer, IDocumentExporter exporter, string completedEventName)
        {
            // With no products the method returns before the writer is opened, so no upload,
            // completion event or progress report happens.
            if (!allProductDocuments.Any())
            {
                return;
            }

            ts.Verbose0($"Uploading product documents for [{allProductDocuments.Count()}] products...");
            int totalDocuments = 0;
            int totalUploadedDocuments = 0;

            // Document writers are opened explicitly here. Disposing them is left to the caller's
            // using block.
            writer.Open();
            foreach (var productDocument in allProductDocuments)
            {
                var result = exporter.Export(productDocument, writer);
                // The per-product results are summed so the final log and event report totals
                // across all products.
                totalDocuments += result.DocumentCount;
                totalUploadedDocuments += result.UploadedDocumentCount;
            }

            // Called once after the loop, not once per product, so the writer can finish the whole
            // upload batch.
            writer.OnUploadComplete();

            ts.Information0($"Uploading product documents completed. Uploaded [{totalUploadedDocuments}] from [{totalDocuments}] documents");
            // The total is passed as the count, and documents that were not uploaded are passed as
            // the last value. For example, 10 documents with 7 uploaded gives 3.
            ExportCompleted(new CompletedEventArgs(completedEventName, totalDocuments, 0, totalDocuments - totalUploadedDocuments));
        }

        public virtual void ExportCategories()
        {
            // Categories come from the "identifiers" table, which LoadIdentifiers sorts by
            // TreeLevel descending. Categories nearest the root are therefore written before their
            // children.
            ts.TraceEvent(TraceEventType.Verbose, 0, "Exporting product categories...");

            using (var writer = CreateCategoryWriter())
            {
                // The handler is removed again before the writer is disposed. If a row throws, the
                // using block still disposes the writer.
                writer.OnProgressChanged += ProgressChanged;

                var tbCategories = m_Context.GetValue<Table>("identifiers");
                var mapping = m_MappingRepository.GetCategoryMapping();

                for (int i = 0; i < tbCategories.RowCount; i++)
                {
                    // Each row becomes a fresh ShopData filled by the category mapping items.
                    var s = ExportRow(tbCategories, i, mapping, m_Context);
                    writer.Write(s);
                }
                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                // Unlike discounts, an empty category table still produces a completion event with
                // a count of 0.
                ExportCompleted(new CompletedEventArgs("Category", tbCategories.RowCount));
            }
            ts.TraceEvent(TraceEventType.Verbose, 0, "Categories export completed.");
        }

        public virtual void ExportDiscounts()
        {
            ts.Information0("Exporting product discounts...");

            var tbDiscountPrices = m_Context.GetValue<Table>("discounts");

            // An empty table returns before a writer is created, so no "set_zeilenrabatte" output
            // and no completion event are produced.
            if (tbDiscountPrices.RowCount == 0)
            {
                ts.Information0("There are no product discounts to export.");
                return;
            }

            using (var writer = CreateDiscountWriter())
            {
                writer.OnProgressChanged += ProgressChanged;

                var mapping = m_MappingRepository.GetDiscountMapping();

                for (int i = 0; i < tbDiscountPrices.RowCount; i++)
                {
                    var s = ExportRow(tbDiscountPrices, i, mapping, m_Context);
                    writer.Write(s);
                }
                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                ExportCompleted(new CompletedEventArgs("Discount", tbDiscountPrices.RowCount));
            }
            ts.Information0("Discount export completed.");
        }

        /// <summary>
        /// Exports debtor prices.
        /// </summary>
        public virtual void ExportDebtorPrices()
        {
            ts.Information0("Exporting debtor prices...");

            // Despite the variable name, this is the "debtorprices" table loaded by
            // LoadDebtorPrices. Its rows go to "set_debitorenpreise".
            var tbDiscountPrices = m_Context.GetValue<Table>("debtorprices");
            if (tbDiscountPrices.RowCount == 0)
            {
                ts.Information0("There are no debtor prices to export.");
                return;
            }

            using (var writer = CreateShopWriter("set_debitorenpreise"))
            {
                writer.OnProgressChanged += ProgressChanged;

                var mapping = m_MappingRepository.GetDebtorPriceMapping();

                for (int i = 0; i < tbDiscountPrices.RowCount; i++)
                {
                    // Rows for an account key and a contact key can both be present. The debtor
                    // price mapping is what handles those duplicates, as noted in
                    // LoadDebtorPrices.
                    var s = ExportRow(tbDiscountPrices, i, mapping, m_Context);
                    writer.Write(s);
                }
                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                ExportCompleted(new CompletedEventArgs("DebtorPrice", tbDiscountPrices.RowCount));
            }
            ts.Information0("Debtor price export completed.");
        }

        /// <summary>
        /// Adapts the writers' event signature to the base class progress reporting.
        /// </summary>
        void ProgressChanged(object sender, ProgressEventArgs args)
        {
            base.ProgressChanged(args);
        }

        /// <summary>
        /// Exports product data.
        /// </summary>
        public virtual void ExportProducts()
        {
            ts.TraceEvent(TraceEventType.Verbose, 0, "Exporting products...");

            using (var writer = CreateProductWriter("set_artikel"))
            {
                writer.OnProgressChanged += ProgressChanged;

                // The table holds one row per parent product (variant ID 0) followed by one row
                // per shop variant, as built by LoadProductData.
                var tbProducts = m_Context.GetValue<Table>("products");
                var mapping = m_MappingRepository.GetProductMapping();

                for (int i = 0; i < tbProducts.RowCount; i++)
                {
                    var s = ExportRow(tbProducts, i, mapping, m_Context);
                    writer.Write(s);
                }
                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                ExportCompleted(new CompletedEventArgs("Product", tbProducts.RowCount));
            }

            // The tracking table is stamped only after the writer has been flushed and disposed.
            // If writing throws, the stamps are not updated.
            OnStockQuantitiesProductExported();
            ts.TraceEvent(TraceEventType.Verbose, 0, "Product export completed.");
        }

        /// <summary>
        /// Exports product options.
        /// </summary>
        public virtual void ExportProductOptions()
        {
            ts.Information0("Exporting product options...");

            // The Code and Referenced_Code columns of this table were filled by
            // SetProductReferenceCodes during LoadData, so the mapping can use shop codes instead
            // of IDs.
            var tbOptions = m_Context.GetValue<Table>("productreferences");
            if (tbOptions.RowCount == 0)
            {
                ts.Information0("There are no product options to export.");
                return;
            }

            using (var writer = CreateProductOptionsWriter())
            {
                writer.OnProgressChanged += ProgressChanged;

                var mapping = m_MappingRepository.GetProductOptionMapping();

                for (int i = 0; i < tbOptions.RowCount; i++)
                {
                    var s = ExportRow(tbOptions, i, mapping, m_Context);
                    writer.Write(s);
                }
                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                ExportCompleted(new CompletedEventArgs("ProductOption", tbOptions.RowCount));
            }
            ts.Information0("Product option export completed.");
        }

        public virtual void ExportStockQuantities()
        {
            // The calculation cannot be cancelled from here because it gets
            // CancellationToken.None. Its progress is forwarded to the base progress reporting.
            CalculateStockQuantities(CancellationToken.None, args =>
            {
                ProgressChanged(args);
            });
            // This returns only variants whose calculated quantity is new or differs from the last
            // exported one.
            var stockQuantities = LoadStockQuantities();

            // When nothing is pending, the method returns before creating a writer, so the
            // tracking table is not updated and no completion progress is reported.
            if (!stockQuantities.Any())
            {
                ts.Information0($"There are no quantites to export for shop {ShopId}");
                return;
            }
            ts.Information0($"Exporting warehouse stock changes. Found {stockQuantities.Count} quantities to be exported.");

            using (var writer = CreateStockQuantitiesWriter())
            {
                writer.OnProgressChanged += ProgressChanged;

                foreach (var stockQuantity in stockQuantities)
                {
                    // Stock rows are built directly with two fields instead of going through a
                    // mapping. The product code itself still comes from the product code mapping
                    // inside LoadStockQuantities.
                    var t = new ShopData();
                    t["Artikel-Nr"] = stockQuantity.ProductCode;
                    // Invariant culture keeps the decimal point independent of the server's
                    // culture, so 12.5 is always written as "12.5".
                    t["Lagerbestand"] = stockQuantity.Quantity.ToString(CultureInfo.InvariantCulture);

                    writer.Write(t);
                }

                writer.Flush();

                writer.OnProgressChanged -= ProgressChanged;
                // The tracking table is marked as exported only after the flush. If writing fails,
                // the same quantities stay pending and are sent again on the next run.
                OnStockQuantitiesExported();
                var message = new LocalizableMessage("ExportComplete", "Export complete");
                // Progress is reported as 1 of 1 directly, because this export does not go through
                // ExportCompleted.
                ProgressChanged(new ProgressEventArgs(1, 1, 1, message));
            }
        }

        #endregion

        #region CreateWriters
        /// <summary>
        /// Creates the category writer.
        /// </summary>
        ExportWriter CreateCategoryWriter()
        {
            // The name is either the connector's target name or, in test mode, the base name of
            // the CSV file.
            return CreateShopWriter("set_kategorien");
        }

        /// <summary>
        /// Creates the discount writer.
        /// </summary>
        ExportWriter CreateDiscountWriter()
        {
            return CreateShopWriter("set_zeilenrabatte");
        }

        /// <summary>
        /// Creates the product options writer.
        /// </summary>
        ExportWriter CreateProductOptionsWriter()
        {
            return CreateShopWriter("set_optionsartikel");
        }

        /// <summary>
        /// Creates the product writer.
        /// </summary>
        ExportWriter CreateProductWriter(string fileName)
        {
            // ExportProducts passes "set_artikel"; the name is handed on unchanged.
            return CreateShopWriter(fileName);
        }

        ExportWriter CreateStockQuantitiesWriter()
        {
            // Stock quantity changes go to their own target, "set_artikel_inkrementell", separate
            // from the full product file.
            return CreateShopWriter("set_artikel_inkrementell");
        }
        #endregion

        #region Factory methods

        /// <summary>
        /// The factory methods are virtual so a subclass can substitute its own writers. In test
        /// mode, images are written into an "Images" subfolder of the test path.
        /// </summary>
        protected virtual ExportDocumentWriter CreateProductImageWriter()
        {
            if (InTestMode)
            {
                return new TestDocumentWriter(m_Portal, Path.Combine(Settings.ExportTestPath, "Images"));
            }
            return new ShopProductImageWriter(m_Portal, GetConnector());
        }

        protected virtual ExportDocumentWriter CreateProductDocumentationWriter()
        {
            if (InTestMode)
            {
                // Test-mode documentation goes into a "Documents" subfolder, separate from images.
                return new TestDocumentWriter(m_Portal, Path.Combine(Settings.ExportTestPath, "Documents"));
            }
            return new ShopProductDocumentationWriter(m_Portal, GetConnector());
        }

        protected virtual ExportWriter CreateShopWriter(string fileName)
        {
            if (InTestMode)
            {
                // For example, a test path "out" with the name "set_kategorien" writes to
                // "out/set_kategorien.csv" (with the platform's path separator).
                return new TestWriter(Path.Combine(Settings.ExportTestPath, fileName + ".csv"));
            }
            // GetConnector is called for every writer created, so each export method gets its own
            // connector writer.
            return new ShopWriter(GetConnector(), fileName);
        }
        #endregion

        #region Export mapping

        /// <summary>
        /// Exports a single row.
        /// </summary>
        protected ShopData ExportRow(Table t, int index, Mapping.Mapping mapping, ExecutionContext context)
        {
            // Each mapping item reads row index from table and writes its fields into the same
            // ShopData. The context is passed along so items can look up other loaded data such as
            // the price calculator or product identifiers.
            var shopData = new ShopData();
            foreach (var mappingItem in mapping.Items)
            {
                mappingItem.Execute(t, index, shopData, context);
            }

            return shopData;
        }
        #endregion

        #region LoadData
        protected void ExportCompleted(CompletedEventArgs args)
        {
            // With no subscribers, the null-conditional call skips the event and progress is still
            // reported.
            OnExportCompleted?.Invoke(this, args);
            var message = new LocalizableMessage("ExportComplete", "Export complete");
            // Progress is reported as complete by passing the total count as both the current and
            // the maximum value.
            ProgressChanged(new ProgressEventArgs(args.TotalCount, args.TotalCount, 1, message));
        }

        protected virtual void LoadData(ExecutionContext context)
        {
            // A shop ID of 0 means no shop is configured. Every query below filters by ShopId, so
            // loading stops here.
            if (ShopId == 0)
            {
                throw new InvalidOperationException("Cannot export product data. Shop is not defined.");
            }

            // LoadIdentifiers walks the category tree down from this root, so an unset root (0)
            // stops the load.
            if (Settings.RootProductCategoryIdentifierId == 0)
            {
                throw new LocalizableException("EShopNoProductRootIdentifier", "Root identifier for shop is not defined");
            }

            ProgressChanged(new ProgressEventArgs(0, new LocalizableMessage("Loading", "Loading data...")));

            // The order matters. "identifiers" must exist before LoadProductIdentifiers.
            // "products" must exist before the image and documentation loads and before
            // SetProductReferenceCodes, which all build product codes from it. Validation runs
            // last, once everything is present.
            context.SetValue("products", LoadProductData(context));
            context.SetValue("identifiers", LoadIdentifiers(context));
            context.SetValue("productidentifiers", LoadProductIdentifiers(context));
            context.SetValue("productimages", LoadProductImages(context));
            context.SetValue("productdocumentation", LoadProductDocuments(context));
            context.SetValue("pricecalculator", LoadProductPrices(context));
            context.SetValue("discounts", LoadProductDiscounts(context));
            context.SetValue("debtorprices", LoadDebtorPrices(context));
            context.SetValue("productreferences", LoadProductReferences(context));

            // The stock quantity calculator comes from the container, is initialized for this shop
            // and is stored under "stockquantitycalculator".
            IStockQuantityCalculator stockQuantity = ContainerFactory.GetItem<IStockQuantityCalculator>(null);
            stockQuantity.Init(ShopId);
            context.SetValue("stockquantitycalculator", stockQuantity);

            // This needs both "products" and "productreferences", so it runs after all loads.
            SetProductReferenceCodes(context);

            // Validation throws on the first problem, which makes Initialize fail before any
            // export can run.
            AssertDataIsValid(context);
        }

        protected virtual Table LoadProductData(ExecutionContext context)
        {
            // The first half of the union returns each parent product that has at least one
            // variant in the shop. It joins the variant tables with ON 1 = 0, so all variant
            // columns are NULL on those rows. The second half returns each shop variant joined to
            // its product; COALESCE makes a variant without a parent use its own ID as Product_ID.
            // Ordering by ProductVariant_ID ascending puts the parent rows, whose variant ID is
            // NULL, first on SQL Server. ShopId fills both {0} and {1}.
            string sql = string.Format(
                @"WITH tProductsVariants AS (
SELECT ProductVariant_ID, ProductVariant_Product_ID
FROM terpProductsVariants
WHERE EXISTS (
  SELECT 1 FROM terpProductsVariantsShops WHERE ProductVariantShop_Shop_ID = {0} AND ProductVariantShop_ProductVariant_ID = ProductVariant_ID)
)
, tProducts AS (
SELECT terpProducts.*
, terpProductsVariants.*
, terpProductsVariants2.* 
, terpCaptions.*
, terpDescriptions.*
, terpProductsVariantsShops.*
, terpProductsVariantsPrizes.*
, terpProducts2.*
FROM terpProducts
JOIN terpCaptions ON Caption_ID = Product_ID
JOIN terpDescriptions ON Description_ID = Product_ID
JOIN terpProducts2 ON Product_ID = Product2_ID
LEFT JOIN terpProductsVariants ON 1 = 0
LEFT JOIN terpProductsVariants2 ON 1 = 0
LEFT JOIN terpProductsVariantsPrizes ON 1 = 0
LEFT JOIN terpProductsVariantsShops ON 1 = 0
WHERE EXISTS (SELECT 1 FROM tProductsVariants WHERE tProductsVariants.ProductVariant_Product_ID = Product_ID)

UNION 

SELECT terpProducts.*
, terpProductsVariants.*
, terpProductsVariants2.* 
, terpCaptions.*
, terpDescriptions.*
, terpProductsVariantsShops.*
, terpProductsVariantsPrizes.*
, terpProducts2.*
FROM terpProductsVariants
JOIN terpProductsVariants2 ON ProductVariant2_ID = ProductVariant_ID
JOIN terpCaptions ON Caption_ID = ProductVariant_ID
JOIN terpDescriptions ON Description_ID = ProductVariant_ID
JOIN terpProductsVariantsPrizes ON ProductVariantPrize_ID = ProductVariant_ID
JOIN terpProductsVariantsShops ON ProductVariant_ID = ProductVariantShop_ProductVariant_ID AND ProductVariantShop_Shop_ID = {1}
JOIN terpProducts ON COALESCE(ProductVariant_Product_ID, ProductVariant_ID) = Product_ID
JOIN terpProducts2 ON Product_ID = Product2_ID
WHERE EXISTS (SELECT 1 FROM tProductsVariants WHERE tProductsVariants.ProductVariant_ID = ProductVariant_ID)
)
SELECT * FROM tProducts
ORDER BY ProductVariant_ID ASC"
                , ShopId, ShopId);
            var tbProducts = m_Portal.GetTable(sql);
            // This collects, for each parent product ID, the shop activity values taken from its
            // variants.
            var parentProducts = new ParentProducts();

            // Rare case: Several variants may contain the same product as parent. Check if all variants of that product are exported and map values by most recent value.
            for (int i = 0; i < tbProducts.RowCount; i++)
            {
                // Parent rows and variants without a parent yield 0 here and are skipped.
                long parentProductId = Convert.ToInt64(tbProducts.GetValue(i, "ProductVariant_Product_ID"));
                if (parentProductId != 0)
                {
                    ParentProductInfo productInfo = null;

                    if (!parentProducts.Contains(parentProductId))
                    {
                        productInfo = new ParentProductInfo(parentProductId);
                        parentProducts.Add(parentProductId, productInfo);
                    }
                    else
                    {
                        productInfo = parentProducts.GetProductInfo(parentProductId);
                    }

                    // Each variant of the same parent overwrites the previous values, so the
                    // parent ends up with the values of its last variant in ProductVariant_ID
                    // order. For example, if variant 10 is active and variant 12 is inactive under
                    // parent 5, parent 5 is treated as inactive.
                    productInfo.ActiveFrom = Convert.ToDateTime(tbProducts.GetValue(i, "ProductVariantShop_ActiveFrom"));
                    productInfo.ActiveUntil = Convert.ToDateTime(tbProducts.GetValue(i, "ProductVariantShop_ActiveUntil"));
                    productInfo.IsActive = Convert.ToBoolean(tbProducts.GetValue(i, "ProductVariant_Active"));
                }
            }

            // Set group product informations to all detail products.
            for (int i = 0; i < tbProducts.RowCount; i++)
            {
                // A variant ID of 0 marks the parent rows produced by the first half of the query.
                if (Convert.ToInt64(tbProducts.GetValue(i, "ProductVariant_ID")) == 0)
                {
                    long groupProductId = Convert.ToInt64(tbProducts.GetValue(i, "Product_ID"));
                    // Parent rows only appear when a shop variant points at them, so the first
                    // loop has already registered an entry for every such ID.
                    ParentProductInfo productInfo = parentProducts.GetProductInfo(groupProductId);

                    // The derived values are written onto the parent row so the product mapping
                    // can read the same columns for parents and variants.
                    tbProducts.SetValue(i, "ProductVariantShop_ActiveFrom", productInfo.ActiveFrom);
                    tbProducts.SetValue(i, "ProductVariantShop_ActiveUntil", productInfo.ActiveUntil);
                    tbProducts.SetValue(i, "ProductVariant_Active", productInfo.IsActive);
                }
            }

            ts.Information0($"Loaded {tbProducts.RowCount} products");
            return tbProducts;
        }

        protected virtual Table LoadIdentifiers(ExecutionContext context)
        {
            // tTree collects every category below the root. tAssignments counts, per category, how
            // many shop variants are assigned to it. tPrunedTable starts at leaves that have
            // assignments with TreeLevel 0 and climbs upward, adding 1 per level. tPrunedTree
            // keeps the highest level found for each node. For example, in root → A → B, with B
            // holding 3 assignments, B gets level 0 and A gets level 1. A's parent code is NULL
            // because its parent is the root itself, which is why the root ID is passed for {0}
            // and again for {2}.
            string sql = string.Format(
                @"WITH tTree AS (
SELECT Dimension_Parent_Dimension_ID AS Parent_ID, Dimension_ID
FROM terpDimensions
WHERE Dimension_Parent_Dimension_ID = {0}

UNION ALL 

SELECT Dimension_Parent_Dimension_ID AS Parent_ID, terpDimensions.Dimension_ID
FROM terpDimensions 
JOIN tTree ON terpDimensions.Dimension_Parent_Dimension_ID = tTree.Dimension_ID
)
, tAssignments AS (
SELECT ItemAdditionalRelation_Related_Item_ID, COUNT(*) AS AssignmentCount 
FROM terpItemsAdditionalRelations
JOIN terpProductsVariantsShops ON ItemAdditionalRelation_Item_ID = ProductVariantShop_ProductVariant_ID AND ProductVariantShop_Shop_ID = {1}
GROUP BY ItemAdditionalRelation_Related_Item_ID
)
, tPrunedTable AS (
SELECT Parent_ID, Dimension_ID, 0 AS TreeLevel 
FROM tTree t1
WHERE NOT EXISTS (SELECT 1 FROM tTree t2 WHERE t1.Dimension_ID = t2.Parent_ID)
AND EXISTS (SELECT 1 FROM tAssignments WHERE ItemAdditionalRelation_Related_Item_ID = Dimension_ID)

UNION ALL

SELECT tTree.Parent_ID, tTree.Dimension_ID, (tPrunedTable.TreeLevel + 1) AS TreeLevel 
FROM tTree
JOIN tPrunedTable ON tPrunedTable.Parent_ID = tTree.Dimension_ID
)
, tPrunedTree AS (
SELECT Parent_ID, Dimension_ID, MAX(TreeLevel) AS TreeLevel, MAX(AssignmentCount) AS AssignmentCount
FROM tPrunedTable
LEFT JOIN tAssignments ON ItemAdditionalRelation_Related_Item_ID = Dimension_ID
GROUP BY Parent_ID, Dimension_ID
)
SELECT TreeLevel, AssignmentCount 
, CASE WHEN tParentIdentifierDimensions.Dimension_ID <> {2} THEN tParentIdentifierDimensions.Dimension_Code ELSE NULL END AS Parent_Dimension_Code
, tIdentifierDimensions.*
, tIdentifierCaptions.*
FROM tPrunedTree
JOIN terpDimensions tIdentifierDimensions ON tIdentifierDimensions.Dimension_ID = tPrunedTree.Dimension_ID
JOIN terpCaptions tIdentifierCaptions ON tIdentifierCaptions.Caption_ID = tPrunedTree.Dimension_ID
JOIN terpDimensions tParentIdentifierDimensions ON tParentIdentifierDimensions.Dimension_ID = tIdentifierDimensions.Dimension_Parent_Dimension_ID
ORDER BY TreeLevel DESC"
            , Settings.RootProductCategoryIdentifierId, ShopId, Settings.RootProductCategoryIdentifierId);

            // Categories without any assigned shop variant below them are not in this table and
            // are therefore not exported.
            var tbIdentifiers = m_Portal.GetTable(sql);
            ts.Information0($"Loaded {tbIdentifiers.RowCount} identifiers");
            return tbIdentifiers;
        }

        protected virtual ProductIdentifiers LoadProductIdentifiers(ExecutionContext context)
        {
            var tbIdentifiers = context.GetValue<Table>("identifiers");

            // An empty category table returns early, which also keeps an empty IN () list out of
            // the SQL below.
            if (tbIdentifiers.RowCount == 0)
            {
                return new ProductIdentifiers();
            }

            var ids = new List<long>(tbIdentifiers.RowCount);
            for (int i = 0; i < tbIdentifiers.RowCount; i++)
            {
                ids.Add(tbIdentifiers.GetValueAsInt64(i, "Dimension_ID"));
            }

            // Only assignments to categories in the pruned tree and to variants in this shop are
            // read. Product_ID uses COALESCE, so a variant's assignment is also recorded under its
            // parent product.
            string sql = string.Format(
@"SELECT ItemAdditionalRelation_Item_ID AS ProductVariant_ID
, COALESCE(ProductVariant_Product_ID, ProductVariant_ID) AS Product_ID,  Dimension_Code 
FROM terpItemsAdditionalRelations
JOIN terpProductsVariants ON ProductVariant_ID = ItemAdditionalRelation_Item_ID
JOIN terpDimensions ON Dimension_ID = ItemAdditionalRelation_Related_Item_ID
JOIN terpProductsVariantsShops ON ProductVariantShop_ProductVariant_ID = ProductVariant_ID AND ProductVariantShop_Shop_ID = {0}
WHERE  Dimension_ID IN ({1})"
                , ShopId, string.Join(", ", ids));

            var tbIdentifierAssignments = m_Portal.GetTable(sql);
            ts.Information0($"Loaded {tbIdentifierAssignments.RowCount} identifier assignments");

            var productIdentifiers = new ProductIdentifiers();
            for (int i = 0; i < tbIdentifierAssignments.RowCount; i++)
            {
                // Entries are keyed by product ID. AssertProductIdentifiersValid later looks
                // products up by that key.
                productIdentifiers.Add(Convert.ToInt64(tbIdentifierAssignments.GetValue(i, "Product_ID"))
                    , Convert.ToInt64(tbIdentifierAssignments.GetValue(i, "ProductVariant_ID"))
                    , Convert.ToString(tbIdentifierAssignments.GetValue(i, "Dimension_Code")));
            }
            return productIdentifiers;
        }

        protected virtual Dictionary<ProductKey, ProductDocuments> LoadProductImages(ExecutionContext context)
        {
            // Images cover two link roles, the main shop image and additional shop images, and are
            // loaded together.
            return LoadProductDocumentTable(context, new[] { Constants.DocumentManagement.Dimensions.DocumentLinkRoleProductShopMainImage.Id,
                Constants.DocumentManagement.Dimensions.DocumentLinkRoleProductShopImage.Id});
        }

        protected virtual Dictionary<ProductKey, ProductDocuments> LoadProductDocuments(ExecutionContext context)
        {
            return LoadProductDocumentTable(context, new[] { Constants.DocumentManagement.Dimensions.DocumentLinkRoleProductShopDocumentation.Id });
        }

        /// <summary>
        /// Groups shop documents by the item they are linked to: a shop variant, or the parent
        /// product of a shop variant. The result is one ProductDocuments entry per item.
        /// </summary>
        protected Dictionary<ProductKey, ProductDocuments> LoadProductDocumentTable(ExecutionContext context, IEnumerable<long> documentLinkRoleIds)
        {
            const string SQL =
@"WITH tDocuments AS (
SELECT DocumentLink_Item_ID, Document_ID, Document_Name, Document_Type, Document_Size
, DocumentLink_Role_Dimension_ID, Document_Modification_Date, Item_MutationDate
FROM terpDocuments
JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID
JOIN tbw2Items ON Item_ID = DocumentLink_ID
WHERE 
  {0}
  DocumentLink_Item_ID IN (
  SELECT ProductVariantShop_ProductVariant_ID 
  FROM terpProductsVariantsShops
  WHERE ProductVariantShop_Shop_ID = {1}

  UNION

  SELECT ProductVariant_Product_ID 
  FROM terpProductsVariants
  JOIN terpProductsVariantsShops ON ProductVariantShop_ProductVariant_ID = ProductVariant_ID AND ProductVariantShop_Shop_ID = {2})
)
SELECT * 
FROM tDocuments";
            // The role filter fills placeholder {0} only when role IDs are given. With an empty
            // list, documents of every role are loaded. ShopId fills {1} and {2}.
            var tbDocuments = m_Portal.GetTable(string.Format(SQL, documentLinkRoleIds.Any() ? "DocumentLink_Role_Dimension_ID IN (" + string.Join(",", documentLinkRoleIds) + ") AND " : string.Empty, ShopId, ShopId));
            // ModificationDate is taken from the link item's Item_MutationDate. ToLookup then
            // groups the documents by linked item ID.
            var documents = tbDocuments.GetTableRows().Select(r => new Document
            {
                ItemId = Convert.ToInt64(r["DocumentLink_Item_ID"]),
                DocumentId = Convert.ToInt64(r["Document_ID"]),
                DocumentName = Convert.ToString(r["Document_Name"]),
                DocumentType = Convert.ToString(r["Document_Type"]),
                DocumentSize = Convert.ToInt32(r["Document_Size"]),
                ModificationDate = Convert.ToDateTime(r["Item_MutationDate"]),
                DocumentLinkRoleId = Convert.ToInt64(r["DocumentLink_Role_Dimension_ID"])
            }).ToLookup(x => x.ItemId, x => x);
            // The lookup count is the number of distinct linked items, not the number of
            // documents.
            ts.Information0($"Loaded documents for {documents.Count} products");

            // The codes are keyed by variant ID, or by product ID for parent rows. This covers
            // both kinds of item the document query can return.
            var codes = GetProductCodes(context);

            var result = new Dictionary<ProductKey, ProductDocuments>();
            foreach (var documentGroup in documents)
            {
                // The dictionary indexer throws KeyNotFoundException if a linked item has no
                // product code.
                var productDocuments = new ProductDocuments(new ProductKey(documentGroup.Key), codes[documentGroup.Key]);
                foreach (var document in documentGroup)
                {
                    productDocuments.Add(document);
                }
                result.Add(productDocuments.ProductKey, productDocuments);
            }

            return result;
        }

        /// <summary>
        /// Loads product prices.
        /// </summary>
        protected virtual PriceCalculator LoadProductPrices(ExecutionContext context)
        {
            string sql = string.Format(
                    @"SELECT Discount_ID, Discount_BOID, Discount_Currency_ID, Discount_ProductVariant_ID
, Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05
, Discount_Quantity, Discount_ValidFrom, Discount_ValidUntil
FROM terpDiscounts 
WHERE (Discount_ValidUntil IS NULL OR GETDATE() < Discount_ValidUntil)
AND (Discount_ValidFrom IS NULL OR GETDATE() > Discount_ValidFrom)
AND Discount_BOID IN (
{0}
)
AND EXISTS (
  SELECT 1 FROM terpProductsVariantsShops 
  WHERE ProductVariantShop_ProductVariant_ID = Discount_ProductVariant_ID AND  ProductVariantShop_Shop_ID = {1})",
                    Constants.Products.Objects.ProductSalesPrice.Id, ShopId);

            var tbPrices = m_Portal.GetTable(sql);
            ts.Information0($"Loaded {tbPrices.RowCount} product prices");

            // Collects the sales prices per variant. AssertProductPricesValid later checks that
            // every exported variant has one.
            var calc = new PriceCalculator();
            for (int i = 0; i < tbPrices.RowCount; i++)
            {
                var priceBoid = Convert.ToInt64(tbPrices.GetValue(i, "Discount_BOID"));
                var productVariantId = Convert.ToInt64(tbPrices.GetValue(i, "Discount_ProductVariant_ID"));

                // A false result means the row is not a sales price. The export then stops with
                // the variant and price type named in the message.
                if (!TryAddPrice(tbPrices, i, calc, productVariantId, priceBoid))
                {
                    var exc = new LocalizableException("EShopProductHasUnsupportedPriceOrDiscount", "Product variant [{productVariant:Short}] has a price or discount of an unsupported type [{discountBoid:Medium}]");
                    exc.LocalizableMessage.SetId("productVariant", productVariantId);
                    exc.LocalizableMessage.SetId("discountBoid", priceBoid);
                    throw exc;
                }
            }

            return calc;
        }

        /// <summary>
        /// Loads product discounts.
        /// </summary>
        /// <param name="context">The context.</param>
        protected virtual Table LoadProductDiscounts(ExecutionContext context)
        {
            var boids = new List<long>();

            // List without BOID is not valid -> see sql below.
            boids.Add(-1);

            // Each flag set in ExportDiscounts adds one discount type. For example, AccountGroup
            // plus Product gives the list "-1,<account group id>,<product id>".
            if (Settings.ExportDiscounts.HasFlag(global::Nortavex.Connectivity.EShop.PhpepperShop.Settings.ExportDiscounts.AccountGroup))
            {
                boids.Add(Constants.Products.Objects.AccountGroupSalesDiscount.Id);
            }

            if (Settings.ExportDiscounts.HasFlag(global::Nortavex.Connectivity.EShop.PhpepperShop.Settings.ExportDiscounts.ProductGroup))
            {
                boids.Add(Constants.Products.Objects.ProductGroupSalesDiscount.Id);
            }

            if (Settings.ExportDiscounts.HasFlag(global::Nortavex.Connectivity.EShop.PhpepperShop.Settings.ExportDiscounts.ProductAccountGroup))
            {
                boids.Add(Constants.Products.Objects.ProductAccountGroupSalesDiscount.Id);
            }

            if (Settings.ExportDiscounts.HasFlag(global::Nortavex.Connectivity.EShop.PhpepperShop.Settings.ExportDiscounts.Product))
            {
                boids.Add(Constants.Products.Objects.ProductSalesDiscount.Id);
            }

            // A discount is kept if it is for an account discount group, for a product group that
            // has a product in this shop, or for a variant in this shop. It must also be valid
            // now.
            string sql = string.Format(
                    @"SELECT Discount_ID, Discount_BOID, Discount_Currency_ID, Discount_ProductVariant_ID
, Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05
, Discount_Quantity, Discount_ValidFrom, Discount_ValidUntil
, Discount_Account_Sales_DiscountGroup_Dimension_ID
, Discount_Product_Group_Dimension_ID
, Product_Code, ProductVariant_Code, ProductVariant_Product_ID
FROM terpDiscounts 
LEFT JOIN terpProductsVariants ON Discount_ProductVariant_ID = ProductVariant_ID
LEFT JOIN terpProducts ON Discount_Product_ID = Product_ID
WHERE (Discount_ValidUntil IS NULL OR GETDATE() < Discount_ValidUntil)
AND (Discount_ValidFrom IS NULL OR GETDATE() > Discount_ValidFrom)
AND Discount_BOID IN ({0})
AND (
Discount_Account_Sales_DiscountGroup_Dimension_ID IS NOT NULL
OR
EXISTS (
  SELECT 1 FROM terpProductsVariantsShops
  JOIN terpProducts ON Product_ID = ProductVariantShop_ProductVariant_ID
  WHERE Product_Group_Dimension_ID = Discount_Product_Group_Dimension_ID AND ProductVariantShop_Shop_ID = {1})
OR
EXISTS (
  SELECT 1 FROM terpProductsVariantsShops 
  WHERE ProductVariantShop_ProductVariant_ID = Discount_ProductVariant_ID AND  ProductVariantShop_Shop_ID = {2})
)",
                  string.Join(",", boids), ShopId, ShopId);

            var tbAllDiscounts = m_Portal.GetTable(sql);
            ts.Information0($"Loaded {tbAllDiscounts.RowCount} discounts");

            return tbAllDiscounts;
        }

        /// <summary>
        /// Loads debtor prices.
        /// </summary>
        /// <param name="context">The context.</param>
        protected virtual Table LoadDebtorPrices(ExecutionContext context)
        {
            // load all discounts and configure required details
            var indiviudalAccountImport = m_MappingRepository.GetIndividualAccountMapping().GetItem<ImportKey>();
            // The prime names of the account and contact import keys are inserted into the SQL as
            // column expressions.
            var contactImport = m_MappingRepository.GetContactMapping().GetItem<ImportKey>();

            // Discounts for contacts will always be general_discount with contactfield primekey
            // Discounts for debtors/accounts are either debtor_general_discount (use debtor number) or contactfield.
            // => filter by both debtor number and contactfield-> duplicates will be removed by mapping
            string sql = string.Format(
                @"WITH tShopAccounts AS (
SELECT DISTINCT Account_ID 
, CASE WHEN {0} <> '' THEN {1}
       ELSE {2} END AS AccountOrContactShopKey
FROM terpAccounts
JOIN terpAccounts2 ON Account2_ID = Account_ID
LEFT JOIN terpAccountsContacts ON AccountContact_Account_ID = Account_ID
LEFT JOIN terpAccountsContacts2 ON AccountContact2_ID = AccountContact_ID
WHERE {3} <> '' OR {4} <> ''
)
SELECT Discount_ID, Discount_BOID, Discount_Currency_ID, Discount_ProductVariant_ID
, Discount_Discount01, Discount_Discount02, Discount_Discount03, Discount_Discount04, Discount_Discount05
, Discount_Quantity, Discount_ValidFrom, Discount_ValidUntil
, Discount_Account_ID
, Product_Code, ProductVariant_Code, ProductVariant_Product_ID
, AccountOrContactShopKey
FROM terpDiscounts
JOIN terpProducts ON Product_ID = Discount_Product_ID
JOIN terpProductsVariants ON ProductVariant_ID = Discount_ProductVariant_ID
JOIN tShopAccounts ON Account_ID = Discount_Account_ID
WHERE (Discount_ValidUntil IS NULL OR GETDATE() < Discount_ValidUntil)
AND (Discount_ValidFrom IS NULL OR GETDATE() > Discount_ValidFrom)
AND Discount_BOID = {5}
AND
EXISTS (
  SELECT 1 FROM terpProductsVariantsShops
  WHERE ProductVariantShop_ProductVariant_ID = Discount_ProductVariant_ID AND ProductVariantShop_Shop_ID = {6}
)",
                indiviudalAccountImport.PrimeName, indiviudalAccountImport.PrimeName, contactImport.PrimeName, indiviudalAccountImport.PrimeName, contactImport.PrimeName, Constants.Products.Objects.AccountSalesPrice.Id, ShopId);

            var tbDebtorPrices = m_Portal.GetTable(sql);
            ts.Information0($"Loaded {tbDebtorPrices.RowCount} debtor prices");
            return tbDebtorPrices;
        }

        /// <summary>
        /// Loads product references.
        /// </summary>
        /// <param name="context">The context.</param>
        protected virtual Table LoadProductReferences(ExecutionContext context)
        {
            var types = new List<long>();
            // -1 keeps the IN list valid when no reference type is enabled, just as the discount
            // load does.
            types.Add(-1);

            // Each flag set in ExportProductReferences adds one reference type to the filter.
            if (Settings.ExportProductReferences.HasFlag(ExportProductReferences.Option))
            {
                types.Add(Constants.Products.Dimensions.ProductReferenceTypeOption.Id);
            }

            if (Settings.ExportProductReferences.HasFlag(ExportProductReferences.Successor))
            {
                types.Add(Constants.Products.Dimensions.ProductReferenceTypeSuccessor.Id);
            }

            if (Settings.ExportProductReferences.HasFlag(ExportProductReferences.Predecessor))
            {
                types.Add(Constants.Products.Dimensions.ProductReferenceTypePredecessor.Id);
            }

            // COALESCE uses the variant ID when present and falls back to the product ID. Both
            // sides of a reference must be assigned to this shop. Code and Referenced_Code start
            // empty and are filled by SetProductReferenceCodes.
            string sql = string.Format(
                @"WITH tReferences AS (
SELECT ProductReference_ProductVariant_ID, ProductReference_Product_ID
, ProductReference_Referenced_ProductVariant_ID, ProductReference_Referenced_Product_ID
, COALESCE(ProductReference_ProductVariant_ID, ProductReference_Product_ID) AS ProductVariant_ID
, COALESCE(ProductReference_Referenced_ProductVariant_ID, ProductReference_Referenced_Product_ID) AS Referenced_ProductVariant_ID
FROM terpProductsReferences
WHERE ProductReference_Type_Dimension_ID IN ({0})
)
SELECT *
,'' AS Code, '' AS Referenced_Code
FROM tReferences
WHERE 
EXISTS (SELECT 1 FROM terpProductsVariantsShops WHERE ProductVariantShop_ProductVariant_ID = ProductVariant_ID AND  ProductVariantShop_Shop_ID = {1})
AND
EXISTS (SELECT 1 FROM terpProductsVariantsShops WHERE ProductVariantShop_ProductVariant_ID = Referenced_ProductVariant_ID AND  ProductVariantShop_Shop_ID = {2})",
    string.Join(",", types), ShopId, ShopId);

            return m_Portal.GetTable(sql);
        }

        /// <summary>
        /// Assert if data from context is valid.
        /// </summary>
        protected virtual void AssertDataIsValid(ExecutionContext context)
        {
            var tbProducts = context.GetValue<Table>("products");
            var tbIdentifiers = context.GetValue<Table>("identifiers");
            var productIdentifiers = context.GetValue<ProductIdentifiers>("productidentifiers");
            var priceCalculator = m_Context.GetValue<PriceCalculator>("pricecalculator");

            // The checks run in this order, and the first failing one throws.
            AssertIdentifiersStructureValid(tbIdentifiers);
            AssertProductIdentifiersValid(tbProducts, productIdentifiers);
            AssertProductPricesValid(tbProducts, priceCalculator);
        }

        protected virtual void AssertIdentifiersStructureValid(Table tbIdentifiers)
        {
            for (int i = 0; i < tbIdentifiers.RowCount; i++)
            {
                var indentifierLevel = Convert.ToInt32(tbIdentifiers.GetValue(i, "TreeLevel"));
                var assignmentCount = Convert.ToInt32(tbIdentifiers.GetValue(i, "AssignmentCount"));

                // A level above 0 means the category has a child that leads to assigned products.
                // Assignments are allowed only on leaves: a category at level 1 with 2 direct
                // assignments throws with its code and the count 2.
                if (indentifierLevel > 0 && assignmentCount > 0)
                {
                    var identifierCode = Convert.ToString(tbIdentifiers.GetValue(i, "Dimension_Code"));

                    var exception = new LocalizableException("EShopInvalidTagStructure", "Shop does not allow products to belong to a category with child categories. Identifier [{code}] is not a leaf but is assigned to [{assignmentCount}] products or variants");
                    exception.LocalizableMessage.SetString("code", identifierCode);
                    exception.LocalizableMessage.SetInt32("assignmentCount", assignmentCount);
                    throw exception;
                }
            }
        }

        /// <summary>
        /// Every product row, whether parent or variant, must have at least one category. A variant
        /// is looked up by its Product_ID, which is its parent's ID.
        /// </summary>
        protected virtual void AssertProductIdentifiersValid(Table tbProducts, ProductIdentifiers productIdentifiers)
        {
            for (int i = 0; i < tbProducts.RowCount; i++)
            {
                var productId = Convert.ToInt64(tbProducts.GetValue(i, "Product_ID"));
                if (!productIdentifiers.Contains(productId))
                {
                    var exception = new LocalizableException("EShopProductHasNoShopTags", "Product [{productVariant:Short}] has no identifiers assigned");
                    exception.LocalizableMessage.SetId("productVariant", productId);
                    throw exception;
                }
            }
        }

        protected virtual void AssertProductPricesValid(Table tbProducts, PriceCalculator priceCalculator)
        {
            for (int i = 0; i < tbProducts.RowCount; i++)
            {
                var productVariantId = Convert.ToInt64(tbProducts.GetValue(i, "ProductVariant_ID"));
                // Parent rows (variant ID 0) need no price. Each variant needs a sales price in
                // the configured currency, because TryAddPrice ignores prices in other currencies.
                if (productVariantId != 0 && !priceCalculator.Contains(productVariantId))
                {
                    var exception = new LocalizableException("EShopProductHasNoPrice", "Product [{productVariant:Short}] has no price assigned");
                    exception.LocalizableMessage.SetId("productVariant", productVariantId);
                    throw exception;
                }
            }
        }

        /// <summary>
        /// Resolves both ends of each product reference to shop product codes, using the codes
        /// built from the products table.
        /// </summary>
        private void SetProductReferenceCodes(ExecutionContext context)
        {
            var tbProductReferences = context.GetValue<Table>("productreferences");
            var codes = GetProductCodes(context);

            for (int i = 0; i < tbProductReferences.RowCount; i++)
            {
                var variantId = Convert.ToInt64(tbProductReferences.GetValue(i, "ProductVariant_ID"));
                // A reference to an ID that is neither a shop variant nor a parent row cannot be
                // resolved and stops the load.
                if (!codes.ContainsKey(variantId))
                {
                    throw new InvalidOperationException($"Product reference: product variant id [{variantId}] cannot be resolved to a product code");
                }
                tbProductReferences.SetValue(i, "Code", codes[variantId]);

                variantId = Convert.ToInt64(tbProductReferences.GetValue(i, "Referenced_ProductVariant_ID"));
                if (!codes.ContainsKey(variantId))
                {
                    throw new InvalidOperationException($"Product reference: referenced product variant id [{variantId}] cannot be resolved to a product code");
                }
                tbProductReferences.SetValue(i, "Referenced_Code", codes[variantId]);

            }
        }

        /// <summary>
        /// Builds a map from ID to shop product code: the variant ID for variant rows and the
        /// product ID for parent rows. The same ShopData is reused for every row, and each Execute
        /// call sets the code field before it is read.
        /// </summary>
        protected IDictionary<long, string> GetProductCodes(ExecutionContext context)
        {
            var products = context.GetValue<Table>("products");
            var shopData = new ShopData();
            var mapping = GetProductCodeMapping();
            var result = new Dictionary<long, string>();
            for (int i = 0; i < products.RowCount; i++)
            {
                var productId = Convert.ToInt64(products.GetValue(i, "Product_ID"));
                var variantId = Convert.ToInt64(products.GetValue(i, "ProductVariant_ID"));

                mapping.Execute(products, i, shopData, context);
                // Dictionary.Add throws if two rows produce the same key.
                result.Add(variantId != 0 ? variantId : productId, shopData[mapping.ShopProduct]);
            }
            return result;
        }

        protected ExportProductCodes GetProductCodeMapping()
        {
            // Only the first ExportProductCodes item in the product mapping is used to produce
            // codes.
            var shopProductCode = m_MappingRepository.GetProductMapping().Items.OfType<ExportProductCodes>().FirstOrDefault();
            if (shopProductCode == null)
            {
                throw new InvalidOperationException("Mapping for product code is not defined");
            }
            return shopProductCode;
        }
        #endregion

        /// <summary>
        /// Returns false only for price types other than the sales price. A sales price in another
        /// currency returns true without being added, so it is skipped without an error.
        /// </summary>
        private bool TryAddPrice(Table tbPrices, int i, PriceCalculator priceCalculator, long productVariantId, long priceBoid)
        {
            var isSalesPrice = priceBoid == Constants.Products.Objects.ProductSalesPrice.Id;
            if (!isSalesPrice)
            {
                return false;
            }

            var currencyId = Convert.ToInt64(tbPrices.GetValue(i, "Discount_Currency_ID"));
            if (currencyId != Settings.Currency.Id)
            {
                return true;
            }

            var quantity = Convert.ToDecimal(tbPrices.GetValue(i, "Discount_Quantity"));
            // Discount01 holds the price amount. Quantity lets one variant have several price
            // tiers.
            var discount = Convert.ToDecimal(tbPrices.GetValue(i, "Discount_Discount01"));
            var validFrom = Convert.ToDateTime(tbPrices.GetValue(i, "Discount_ValidFrom"));
            var validUntil = Convert.ToDateTime(tbPrices.GetValue(i, "Discount_ValidUntil"));

            priceCalculator.AddPrice(productVariantId, discount, quantity, validFrom, validUntil);

            return true;
        }

        /// <summary>
        /// Stamps every exported variant in the tracking table with the server's time and clears
        /// its exported quantity and quantity export date. The next stock export therefore sends
        /// all of these variants again. Rows for this shop that were not stamped in this run are
        /// then deleted.
        /// </summary>
        protected virtual void OnStockQuantitiesProductExported()
        {
            // use date from database to compare/set dates later!
            var now = m_Portal.ServerDate;
            // The time is written as an ODBC timestamp literal at second precision. Rows stamped
            // in this run carry exactly this value, so the later "<" comparison does not delete
            // them.
            var formattedNow = string.Format("{{ts '{0:yyyy-MM-dd HH:mm:ss}'}}", now);

            using (var script = m_Portal.CreateDBScript())
            {
                // All statements run in one transaction that is committed when the script
                // executes, so the stamps and the cleanup take effect together.
                script.AddBeginTransaction();
                script.AddCommitAllTransactionsOnExecute();

                // mark products as exported
                var tbProducts = m_Context.GetValue<Table>("products");

                for (int i = 0; i < tbProducts.RowCount; i++)
                {
                    var productId = tbProducts.GetValueAsInt64(i, "Product_ID");
                    var productVariantId = tbProducts.GetValueAsInt64(i, "ProductVariant_ID");

                    // Parent rows are not tracked; only variants get stock quantity entries.
                    if (productVariantId == 0)
                    {
                        continue;
                    }

                    // Updates the existing row for this shop, variant and product, or inserts a
                    // new one, so each combination keeps a single tracking row.
                    var sql = $@"IF EXISTS (SELECT 1
FROM terpProductShopWarehouseQuantityExports
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {ShopId}
  AND ProductShopWarehouseQuantityExport_ProductVariant_ID = {productVariantId}
  AND ProductShopWarehouseQuantityExport_Product_ID = {productId})
BEGIN
  UPDATE terpProductShopWarehouseQuantityExports
  SET ProductShopWarehouseQuantityExport_ProductExportDate = {formattedNow}
  , ProductShopWarehouseQuantityExport_ExportedQuantity = NULL, ProductShopWarehouseQuantityExport_QuantityExportDate = NULL
  WHERE ProductShopWarehouseQuantityExport_Shop_ID = {ShopId}
  AND ProductShopWarehouseQuantityExport_ProductVariant_ID = {productVariantId}
  AND ProductShopWarehouseQuantityExport_Product_ID = {productId}
END
ELSE
BEGIN
  INSERT INTO terpProductShopWarehouseQuantityExports (
    ProductShopWarehouseQuantityExport_Product_ID
    , ProductShopWarehouseQuantityExport_ProductVariant_ID
    , ProductShopWarehouseQuantityExport_Shop_ID
    , ProductShopWarehouseQuantityExport_ProductExportDate)
  VALUES ({productId}, {productVariantId}, {ShopId}, {formattedNow})
END";
                    script.AddSQL(sql);
                }

                // cleanup old data
                script.AddSQL($@"DELETE FROM terpProductShopWarehouseQuantityExports WITH (ROWLOCK)
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {ShopId}
AND ProductShopWarehouseQuantityExport_ProductExportDate < {formattedNow}");
                script.Execute();
            }
        }

        protected virtual void OnStockQuantitiesExported()
        {
            using (var script = m_Portal.CreateDBScript())
            {
                script.AddBeginTransaction();
                script.AddCommitAllTransactionsOnExecute();
                // Uses the same pending condition as LoadStockQuantities. After this update,
                // unchanged quantities are no longer pending on the next run.
                script.AddSQL($@"UPDATE terpProductShopWarehouseQuantityExports
SET ProductShopWarehouseQuantityExport_ExportedQuantity = ProductShopWarehouseQuantityExport_CalculatedQuantity
, ProductShopWarehouseQuantityExport_QuantityExportDate = GETDATE()
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {ShopId}
AND ProductShopWarehouseQuantityExport_CalculatedQuantity IS NOT NULL
AND (
 ProductShopWarehouseQuantityExport_ExportedQuantity IS NULL
 OR 
 ProductShopWarehouseQuantityExport_ExportedQuantity <> ProductShopWarehouseQuantityExport_CalculatedQuantity
)");

                script.Execute();
            }
        }

        protected virtual void CalculateStockQuantities(CancellationToken cancellationToken, Action<ProgressEventArgs> progressChange)
        {
            // SingleOrDefault throws if the product mapping contains more than one warehouse stock
            // item. With none, the code below throws instead.
            var stockQuantity = m_MappingRepository.GetProductMapping().Items
                .OfType<ExportProductWarehouseStock>()
                .SingleOrDefault();
            if (stockQuantity == null)
            {
                throw new InvalidOperationException("Stock quantity mapping is not defined");
            }

            // The calculation gets the portal, the shop and the mapping's QuantityCalculation
            // setting. ExportStockQuantities reads the tracking table right after this call.
            var calculations = new CalculateStockQuantityChanges(Portal, ShopId, stockQuantity.QuantityCalculation);
            calculations.DoCalculate(cancellationToken, progressChange);
        }

        protected virtual IReadOnlyList<(string ProductCode, decimal Quantity)> LoadStockQuantities()
        {
            var codes = GetProductCodeMapping();
            // A row is pending when it has a calculated quantity and either nothing has been
            // exported yet or the exported value differs. For example, exported 5 with calculated
            // 3 is pending, 3 and 3 is skipped, and NULL with 3 after a product export is pending.
            string sql = $@"SELECT Product_ID, Product_Code, ProductVariant_ID, ProductVariant_Code, ProductVariant_Product_ID
, ProductShopWarehouseQuantityExport_CalculatedQuantity
FROM terpProductShopWarehouseQuantityExports
JOIN terpProducts ON Product_ID = ProductShopWarehouseQuantityExport_Product_ID
JOIN terpProductsVariants ON ProductVariant_ID = ProductShopWarehouseQuantityExport_ProductVariant_ID
WHERE ProductShopWarehouseQuantityExport_Shop_ID = {ShopId}
AND ProductShopWarehouseQuantityExport_CalculatedQuantity IS NOT NULL
AND (
 ProductShopWarehouseQuantityExport_ExportedQuantity IS NULL
 OR 
 ProductShopWarehouseQuantityExport_ExportedQuantity <> ProductShopWarehouseQuantityExport_CalculatedQuantity
)";

            var table = m_Portal.GetTable(sql);
            var exportQuantities = new List<(string ProductCode, decimal Quantity)>();

            var shopData = new ShopData();
            // The code mapping gets a fresh, empty context, so it works only from the row's own
            // columns.
            var context = new ExecutionContext();

            for (int i = 0; i < table.RowCount; i++)
            {
                var quantity = Convert.ToDecimal(table.GetValue(i, "ProductShopWarehouseQuantityExport_CalculatedQuantity"));

                // The product code mapping runs on this tracking query's rows, which carry both
                // the product and the variant code columns it reads.
                codes.Execute(table, i, shopData, context);
                var code = shopData[codes.ShopProduct];

                exportQuantities.Add((code, quantity));
            }
            return exportQuantities;
        }
    }
}

/*
 * Imports sales documents together with their lines from flat rows. Keys starting with
 * "SalesDocumentItem" describe a line, and every other key describes the header. ImportElementItem
 * groups consecutive rows by the first key field. A changed key hands the collected document to
 * the import and starts a new one, and a repeated key adds a line. ImportGatewayObject finds or
 * creates the header, creates one line item per position in row order, raises the create, update
 * or ignore event, and then recalculates the document amounts once. Rows for one document must
 * therefore be adjacent, because a key that reappears after another key starts a second document.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class SalesDocumentAndPositionAndPositionsGateway : SalesDocumentGateway, IGateway
    {
        /// <summary>
        /// Business object GUIDs used when creating lines: product lines and text lines.
        /// </summary>
        private const string m_ProductPositionGUID = "2302b62e-6a2e-4d5c-b2de-599054c823e8";
        private const string m_TextPositionGUID = "0c039906-b346-47de-9337-dc722dc7a5fe";

        /// <summary>
        /// Key of the document being collected. An empty first key equals this start value, so it
        /// reaches the else branch with no document and throws.
        /// </summary>
        private string m_KeyValue = "";

        public SalesDocumentAndPositionAndPositionsGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            // The header link is set by CreatePosition, so any input value for it is ignored.
            this.m_IgnoredFields.Add("SalesDocumentItem_SalesDocument_ID");
            // Line amounts are not accepted from input; they are recalculated by RefreshAmounts
            // after each document is imported.
            m_ProhibitedFields.AddRange(new string[] 
            {
                "SalesDocumentItem_Amount",
                "SalesDocumentItem_AmountBC",
                "SalesDocumentItem_AmountCC",
                "SalesDocumentItem_AmountFAC",
                "SalesDocumentItem_AmountTax",
                "SalesDocumentItem_AmountTaxBC",
                "SalesDocumentItem_AmountTaxCC",
                "SalesDocumentItem_AmountTaxFAC",
                "SalesDocumentItem_AmountDisplay",
                "SalesDocumentItem_AmountBCDisplay",
                "SalesDocumentItem_AmountBeforeDiscount",
                "SalesDocumentItem_AmountDiscount"
            });
        }

        protected override void CheckPropertyRequiredFields(string BOGUID, StringBuilder missedFields)
        {
            // Collects required fields of both the header object and the product line object into
            // the same message.
            base.CheckPropertyRequiredFields(BOGUID, missedFields);
            base.CheckPropertyRequiredFields(m_ProductPositionGUID, missedFields);
        }

        protected override void SetProperty(BusinessItem bItem, OblaTec.BW2Browser.Infos.PropertyInfo prop, string value)
        {
            base.SetProperty(bItem, prop, value);
            if (string.Compare(prop.Name, "SalesDocumentItem_Product_ID", true) == 0)
            {
                // Retrieve the associated product variant if it exists and bItem.Silent. bItem.ResolveValue() has not been done yet.
                if (bItem.Silent && !string.IsNullOrEmpty(value))
                {
                    long productID = Convert.ToInt64(bItem.Properties["SalesDocumentItem_Product_ID"].Value);
                    // The product ID is copied into the variant field only when it is non-zero and
                    // its business object is not the variant product type.
                    if (productID != 0 &&
                        string.Compare(m_Portal.Cache.GetItemBOGUID(productID), Nortavex.Business.Constants.Products.Objects.VariantProduct.Guid, true) != 0)
                    {
                        bItem.Properties["SalesDocumentItem_ProductVariant_ID"].Value = productID;
                    }
                }
            }
        }

        protected override void ImportElementItem(DBScript dbs, ref int importedCount)
        {
            // Check if it is a new sales document
            if (m_KeyValue != GetValue(m_ItemResolver.KeyFields.First<string>()))
            {
                // Runs while m_CurrentObject still holds the previous document; on the first row,
                // no document has been collected yet.
                this.ImportGatewayObject(dbs, ref importedCount);
                // The new document takes the header fields and, from the same row, its first line.
                m_CurrentObject = new SalesDocument(m_Items, m_ItemResolver.KeyFields.First<string>());
                m_KeyValue = m_CurrentObject.Key;
            }
            else
            {
                if (m_CurrentObject == null) throw new InvalidOperationException("Sales document for a new line is not found. Check, the sales document key field is filled out and correctly configured in the item resolver");
                // Each further row with the same key adds one line from its SalesDocumentItem
                // fields only; its header fields are not used.
                m_CurrentObject.Lines.Add(new Position(m_Items));
            }
        }

        protected override void ImportGatewayObject(GatewayObject gwObject, DBScript dbs)
        {
            SalesDocument sdo = gwObject as SalesDocument;
            BusinessItem currentSalesDocument = null;
            try
            {
                // If no business item is returned, the document is reported as ignored and none of
                // its lines are written.
                bool isNew = GetBusinessItem(ref currentSalesDocument, sdo.Properties);
                if (currentSalesDocument != null)
                {
                    ImportItem(currentSalesDocument, sdo.Properties, dbs);
                    if (currentSalesDocument != null)
                    {
                        for (int i = 0; i < sdo.Lines.Count; i++)
                        {
                            Position pos = (Position)sdo.Lines[i];
                            // Node order is 1-based: the first line gets 1, the second 2, and so
                            // on.
                            BusinessItem position = CreatePosition(currentSalesDocument, pos, i + 1);
                            // CreatePosition returns null for a line without a product when text
                            // lines are off, so that line is skipped.
                            if (position != null) position.SaveAndCloseToDBScript(dbs, false);
                        }
                    }
                    else
                    {
                        throw new ArgumentException(m_Portal.Translation.GetFieldCurrentCaption("NoContractKey"));
                    }
                    if (isNew) _OnCreateItem(currentSalesDocument, null);
                    else _OnUpdateItem(currentSalesDocument, null);
                }
                else _OnIgnoreItem(sdo.Properties, null);
                if (currentSalesDocument != null)
                {
                    // The header is closed into the script first; amounts are then recalculated
                    // once for the whole document.
                    currentSalesDocument.CloseToDBScript(dbs);

                    // A new header has no ID yet, so a resolver string lets the script find the ID
                    // when it runs.
                    DocumentBase.RefreshAmounts(dbs, "Sales", (currentSalesDocument.ID != 0 ? currentSalesDocument.ID.ToString() : ResolveID.GetResolverString(dbs, currentSalesDocument.GUID)));
                }
            }
            finally
            {
                // Closes the header if an exception left it open.
                if ((currentSalesDocument != null) && (currentSalesDocument.IsClosed == false)) currentSalesDocument.Close();
            }
        }

        private BusinessItem CreatePosition(BusinessItem biSalesDocument, Position position, int nodeOrder)
        {
            // e.g. sales contract items, sales invoice items, etc ...
            BusinessItem result = null;

            // A line counts as a product line when either the variant or the product field is
            // present and non-empty.
            if ((position.Properties.ContainsKey("SalesDocumentItem_ProductVariant_ID") && (position.Properties["SalesDocumentItem_ProductVariant_ID"].ToString()) != "") ||
                (position.Properties.ContainsKey("SalesDocumentItem_Product_ID") && (position.Properties["SalesDocumentItem_Product_ID"].ToString()) != ""))
            {
                result = biSalesDocument.CreateItem(m_ProductPositionGUID, false);
                (result as DocumentItemBase).DoNotRefreshTotals = true;
                // For a header not yet in the database, the link is a ResolveID on its UniqueId,
                // resolved when the script runs.
                if (biSalesDocument.ID == 0) result.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new OblaTec.BW2Browser.BusinessObjects.ResolveID(biSalesDocument.UniqueId);
                else result.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = biSalesDocument.ID;

                result.Properties["SalesDocumentItem_ImportRequiresActivation"].ManagedValue = true;

                ImportItemValues(result, position.Properties);
                // The row order is used only when the imported values left the node order empty.
                if (result.Properties["SalesDocumentItem_NodeOrder"].Value == null) result.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;
            }
            else if (m_NoProductAsTextLine)
            {
                result = biSalesDocument.CreateItem(m_TextPositionGUID, false);
                if (biSalesDocument.ID == 0) result.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new OblaTec.BW2Browser.BusinessObjects.ResolveID(biSalesDocument.UniqueId);
                else result.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = biSalesDocument.ID;

                result.Properties["SalesDocumentItem_ImportRequiresActivation"].ManagedValue = true;

                ImportItemValues(result, position.Properties);
                if (result.Properties["SalesDocumentItem_NodeOrder"].Value == null) result.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;
            }
            return result;
        }

        /// <summary>
        /// Header part of a document: every row key without the SalesDocumentItem prefix
        /// (case-insensitive), plus the first line taken from the same row.
        /// </summary>
        private class SalesDocument : GatewayObject
        {
            public SalesDocument(Hashtable items, string keyField)
            {
                // The document key is the row's value for the first key field.
                m_Key = (string)items[keyField];
                foreach (System.Collections.DictionaryEntry de in items)
                {
                    if (!(de.Key as string).StartsWith("SalesDocumentItem", StringComparison.InvariantCultureIgnoreCase))
                        m_Properties.Add(de.Key, de.Value);
                }
                this.Lines.Add(new Position(items));
            }
        }

        /// <summary>
        /// One document line built from the prefixed keys of a row; keys and values are cast to
        /// string.
        /// </summary>
        private class Position : GatewayObject
        {
            public Position(Hashtable items)
            {
                foreach (System.Collections.DictionaryEntry de in items)
                {
                    if ((de.Key as string).StartsWith("SalesDocumentItem", StringComparison.InvariantCultureIgnoreCase))
                        m_Properties.Add((string)de.Key, (string)de.Value);
                }
            }
        }
    }
}

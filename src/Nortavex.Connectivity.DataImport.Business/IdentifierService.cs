/*
 * Links items to identifiers and creates missing identifiers below a parent, writing every change
 * into a DBScript through a ConstructionProjectIdentifierHelper built for the configured language.
 * For items that already have a database id, existing links are checked first: by SQL in
 * CreateLink, and through an IdentifierResolver in CreateLinksAndIdentifiers. Items without an id
 * are passed on as ResolveID and always get a new link. The resolver is kept in a field and reused
 * while consecutive calls target the same item.
 */
using System;
using System.Collections.Generic;
using OblaTec.BusinessSuite.SharedClasses;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Portal = OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Tools;
using Nortavex.ObjectModel;

namespace Nortavex.Connectivity.DataImport
{
    public class IdentifierService : IIdentifierService
    {
        private IdentifierHelper IdentifierHelper;
        private IdentifierResolver IdentifierResolver;
        private Portal Portal;
        /// <summary>
        /// The "D" initializer is always replaced by the constructor argument.
        /// </summary>
        private String LanguageCode = "D"; 

        public IdentifierService(Portal portal, string languageCode)
        {
            this.Portal = portal;
            this.LanguageCode = languageCode;
            this.IdentifierHelper = new Nortavex.Connectivity.DataImport.ConstructionProjectIdentifierHelper(portal, this.LanguageCode, new LanguageCodeResolver(portal, this.LanguageCode));
        }

        public void CreateLink(Nortavex.ObjectModel.ItemUniqueId itemUniqueId, Int64 identifierId, DBScript dbs)
        {
            if(identifierId == 0)
            {
                throw new ArgumentException("identifierId");
            }
            
            // For an existing item, a link is scripted only when no relation row to this
            // identifier exists yet.
            if(itemUniqueId.Id != 0)
            {
                var sql = string.Format(@"SELECT 1 
FROM terpItemsAdditionalRelations
WHERE ItemAdditionalRelation_Item_ID = {0}
AND ItemAdditionalRelation_Related_Item_ID = {1}", itemUniqueId.Id, identifierId);
                var table = this.Portal.GetTableNoCacheUpdate(sql);

                if (table.RowCount == 0)
                {
                    this.IdentifierHelper.CreateIdentifierLink(dbs, itemUniqueId.Id, identifierId);
                }
            }
            else
            {
                this.IdentifierHelper.CreateIdentifierLink(dbs, new ResolveID(itemUniqueId, true), identifierId);
            }
        }

        public void CreateLinksAndIdentifiers(Nortavex.ObjectModel.ItemUniqueId itemUniqueId, IEnumerable<IdentifierInfo> identifiers, DBScript dbs)
        {
            // Each identifier is validated inside the loop, so an invalid one throws after earlier
            // identifiers have already been scripted into dbs.
            foreach(var identifier in identifiers)
            {
                if(String.IsNullOrEmpty(identifier.Code))
                {
                    throw new ArgumentException("Code");
                }
                if(String.IsNullOrEmpty(identifier.Caption))
                {
                    throw new ArgumentException("Caption");
                }
                if(identifier.ParentIdentifierId == 0)
                {
                    throw new ArgumentException("ParentIdentifierId");
                }

                if(!this.LinkExists(itemUniqueId, identifier))
                {
                    var parentIdentifierPath = Portal.Cache.GetItemTextShort(identifier.ParentIdentifierId);
                    // Example: parent short text "Roles", code "R1", language "D" and caption
                    // "Owner" give "Roles|R1|D__Owner".
                    var identifierPath = parentIdentifierPath + "|" + identifier.Code + "|" + this.LanguageCode + "__" + identifier.Caption; // after "__" is the caption

                    if (itemUniqueId.Id != 0)
                    {
                        this.IdentifierHelper.CreateIdentifiers(dbs, itemUniqueId.Id, identifierPath);
                    }
                    else
                    {
                        this.IdentifierHelper.CreateIdentifiers(dbs, new ResolveID(itemUniqueId, true), identifierPath);
                    }
                }
            }
        }

        private Boolean LinkExists(Nortavex.ObjectModel.ItemUniqueId itemUniqueId, IdentifierInfo identifier)
        {
            if(itemUniqueId.Id == 0) // do not check as the object having no id will be new (even linked only to dimensions)
            {
                return false;
            }

            // The resolver is rebuilt only when the item id changes, so a run of identifiers for
            // one item shares a single resolver.
            if (this.IdentifierResolver == null || this.IdentifierResolver.ItemId != itemUniqueId.Id)
            {
                this.IdentifierResolver = new IdentifierResolver(this.Portal, this.IdentifierHelper, itemUniqueId.Id);
            }

            return this.IdentifierResolver.ResolveID(identifier.Code, identifier.ParentIdentifierId) != null;
        }
    }
}

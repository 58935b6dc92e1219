using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Connectivity.DataImport
{
    public interface IIdentifierService
    {
        /// <summary>
        /// For each identifier in the collection create an Identifier and create a link to the item. Identifier and link creation
        /// is executed in the provided <paramref name="dbs"/> but without closing the DBScript. 
        /// </summary>
        /// <param name="itemUniqueId"></param>
        /// <param name="identifiers"></param>
        void CreateLinksAndIdentifiers(Nortavex.ObjectModel.ItemUniqueId itemUniqueId, IEnumerable<IdentifierInfo> identifiers, DBScript dbs);

        /// <summary>
        /// Will create one link for the provided item id and identifier id.
        /// </summary>
        /// <param name="itemUniqueId"></param>
        /// <param name="identifierId"></param>
        /// <param name="dbs"></param>
        void CreateLink(Nortavex.ObjectModel.ItemUniqueId itemUniqueId, Int64 identifierId, DBScript dbs);        
    }

    /// <summary>
    /// This is a value type, so each assignment copies it. The Object fields can hold a value of
    /// any type, or null.
    /// </summary>
    public struct ProjectAccount
    {
        public Int64 Id;
        public Object AccountID;
        public String AccountTypeCode;
        public String AccountTypeName;
        public Object ContactID;
    }
    

    

    
}

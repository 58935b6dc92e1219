/*
 * Holds the event data for a single item's import outcome: a message, the key values, and an
 * optional ItemUniqueId that the two-argument constructor leaves null, all fixed at construction.
 */
namespace Nortavex.Connectivity.DataImport

{
    using System;

    public class ItemImportEventArgs : EventArgs
    {
        private string[] m_Keys;
        private string m_Message;
        private ItemUniqueId m_ItemPortalId;

        public string[] Keys => m_Keys;
        public string Message => m_Message;
        public ItemUniqueId ItemPortalId => m_ItemPortalId;

        public ItemImportEventArgs(string message, string[] keys) : this(message, keys, null) { }
        
        public ItemImportEventArgs(string message, string[] keys, ItemUniqueId itemPortalId)
        {
            m_Message = message;
            m_Keys = keys;
            m_ItemPortalId = itemPortalId;
        }
    }
}

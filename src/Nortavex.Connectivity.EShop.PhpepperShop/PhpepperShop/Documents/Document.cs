/*
 * Plain data record for one portal document being exported: its ids, file name and extension, byte
 * size and modification date, which the writers compare with files already on the shop.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    public class Document
    {
        /// <summary>
        /// The item to which this document belongs
        /// </summary>
        public long ItemId { get; set; }
        public long DocumentId { get; set; }
        public string DocumentName { get; set; }
        public string DocumentType { get; set; }
        public int DocumentSize { get; set; }
        public DateTime ModificationDate { get; set; }
        public long DocumentLinkRoleId { get; set; }
    }
}

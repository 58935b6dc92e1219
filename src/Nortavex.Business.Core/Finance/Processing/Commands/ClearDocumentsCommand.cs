/*
 * Base for the document-clearing commands: an optional clearing date and a growing list of
 * documents.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public abstract class ClearDocumentsCommand : ICommand
    {
        public DateTime? ClearingDate { get; set; }

        public void AddDocuments(IEnumerable<DocumentData> providers)
        {
            // Appends every document from the sequence; duplicates are kept and nothing is
            // removed.
            this.documents.AddRange(providers);
        }

        public IEnumerable<DocumentData> Documents => this.documents;

        protected List<DocumentData> documents = new List<DocumentData>();
    }
}

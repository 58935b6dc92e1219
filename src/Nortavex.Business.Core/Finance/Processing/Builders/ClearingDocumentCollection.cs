/*
 * Groups the documents to be cleared together into primary, related and additional lists, which
 * enumerate in that order as one sequence. The constructors fix the document type and seed the
 * primary and related documents. Later Add calls reach only the additional list. Remove can take
 * out additional or related documents but never primary ones.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class ClearingDocumentCollection : IEnumerable<DocumentData> {
        private List<DocumentData> primaryDocuments;
        private List<DocumentData> relatedDocuments;
        private List<DocumentData> additionalDocuments;

        public DocumentType DocumentType { get; }

        public ClearingDocumentCollection(DocumentType documentType) {
            DocumentType = documentType;
            primaryDocuments = new List<DocumentData>();
            relatedDocuments = new List<DocumentData>();
            additionalDocuments = new List<DocumentData>();
        }

        public ClearingDocumentCollection(DocumentData primaryDocument, IEnumerable<DocumentData> relatedDocuments) : this(primaryDocument.DocumentType) {
            primaryDocuments.Add(primaryDocument);
            this.relatedDocuments.AddRange(relatedDocuments);
        }

        /// <summary>
        /// The type comes from the first primary document, so an empty sequence makes First throw
        /// InvalidOperationException. Related documents passed here are not checked for type or
        /// duplicates.
        /// </summary>
        public ClearingDocumentCollection(IEnumerable<DocumentData> primaryDocuments, IEnumerable<DocumentData> relatedDocuments) : this(primaryDocuments.First().DocumentType) {
            this.primaryDocuments.AddRange(primaryDocuments);
            this.relatedDocuments.AddRange(relatedDocuments);
        }

        public IEnumerator<DocumentData> GetEnumerator() {
            return AllDocuments.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return AllDocuments.GetEnumerator();
        }

        private IEnumerable<DocumentData> AllDocuments {
            get {
                foreach (var d in primaryDocuments) {
                    yield return d;
                }
                foreach (var d in relatedDocuments) {
                    yield return d;
                }
                foreach (var d in additionalDocuments) {
                    yield return d;
                }
            }
        }

        /// <summary>
        /// Returns false without adding when the type differs from DocumentType, or when any
        /// document in the three lists already has the same id. A repeated id is therefore kept
        /// only once.
        /// </summary>
        public bool Add(DocumentData document) {
            if (document.DocumentType != DocumentType) {
                return false;
            }
            if (this.Where(d => d.DocumentId == document.DocumentId).Any()) {
                return false;
            }
            additionalDocuments.Add(document);
            return true;
        }

        /// <summary>
        /// Looks in the additional list first and then in related. Returns false when the id is in
        /// neither list, which includes ids that belong to a primary document.
        /// </summary>
        public bool Remove(long documentId) {
            var document = additionalDocuments.Where(d => d.DocumentId == documentId).FirstOrDefault();
            if (document != null) {
                return additionalDocuments.Remove(document);
            }
            document = relatedDocuments.Where(d => d.DocumentId == documentId).FirstOrDefault();
            return document != null && relatedDocuments.Remove(document);
        }
    }
}

/*
 * Holds one email signature's id, name, language, purpose and node order. The signature text is
 * fetched through EmailSignatureInfoLoader.GetEmailSignature only when Content is first read, and
 * is then kept in m_Format.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.EmailAccountInfos
{
    public struct EmailSignatureInfo
    {
        private string m_Format;
        private OblaTec.BW2Browser.Portal m_Portal;
        long _SignatureId;
        EmailFormat Format;
        string _Name;
        long _LanguageId;
        long _PurposeId;
        decimal _NodeOrder;

        public long SignatureId { get => _SignatureId; private set => _SignatureId = value; }

        public string Name { get => _Name; private set => _Name = value; }

        public long LanguageId { get => _LanguageId; private set => _LanguageId = value; }

        public long PurposeId { get => _PurposeId; private set => _PurposeId = value; }

        public decimal NodeOrder { get => _NodeOrder; private set => _NodeOrder = value; }

        /// <summary>
        /// Calling : this() zero-initialises every field, which the struct constructor needs before
        /// it may call the property setters. m_Format stays null, so Content loads the text lazily.
        /// </summary>
        public EmailSignatureInfo(string name, long languageId, long purposeId, decimal NodeOrder, OblaTec.BW2Browser.Portal portal, long signatureId, EmailFormat format)
            : this()
        {
            Name = name;
            LanguageId = languageId;
            PurposeId = purposeId;
            this.NodeOrder = NodeOrder;
            m_Portal = portal;
            SignatureId = signatureId;
            Format = format;
        }

        /// <summary>
        /// Because this is a struct, the cached text lives only in the copy whose Content was read.
        /// A fresh copy, such as one taken from a dictionary, queries the database again.
        /// </summary>
        public string Content
        {
            get
            {
                    if (m_Format == null)
                    {
                        m_Format = EmailAccountInfoProvider.EmailSignatureInfoLoader.GetEmailSignature(m_Portal, SignatureId, Format);
                    }
                    return m_Format;
            }
        }
    }
}

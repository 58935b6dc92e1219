using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.SharedClasses;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Manages system identifiers of construction projects.
    /// </summary>
    public class ConstructionProjectIdentifierHelper
        : IdentifierHelper
    {
        private LanguageCodeResolver m_LanguageCodeResolver;

        /// <summary>
        /// Initializes a new instance of the Nortavex.Connectivity.DataImport.ConstructionProjectIdentifierHelper class.
        /// </summary>
        /// <param name="p">
        /// A reference to portal object.
        /// </param>
        /// <param name="defaultLanguageCode">
        /// String with default language code.
        /// </param>
        /// <param name="languageCodeResolver">
        /// Instance of LanguageCodeResolver class for converting language codes.
        /// </param>
        public ConstructionProjectIdentifierHelper(Portal p, string defaultLanguageCode, LanguageCodeResolver languageCodeResolver)
            : base(p, languageCodeResolver.ResolveSystemLanguageCode(defaultLanguageCode))
        {
            // Thread safety is switched off for this helper.
            AsThreadSafe = false;
            m_LanguageCodeResolver = languageCodeResolver;
        }

        /// <summary>
        /// Sets identifier name.
        /// </summary>
        /// <param name="bItem">
        /// Identifier business item.
        /// </param>
        /// <param name="caption">
        /// Text line of captions in different languages as 'pl_name1/ru_name2'.
        /// </param>
        protected override void OnSetIdentifierCaption(BusinessItem bItem, string caption)
        {
            // Each slash-separated part is one caption, either a bare text for the default
            // language or a language code and text joined by a double underscore, for example
            // "pl__name1/ru__name2".
            foreach (var textLine in caption.Split('/'))
            {
                // The split is made at the first double underscore only and drops empty entries, so
                // "pl__name" gives two texts and a text that itself contains an underscore stays whole.
                var texts = textLine.Split(new[] { "__" }, 2, StringSplitOptions.RemoveEmptyEntries);
                if (texts.Length == 0)
                {
                    continue;
                }
                if (texts.Length == 1)
                {
                    // A part with no language prefix writes to the caption property of the default
                    // language resolved in the constructor.
                    bItem.Properties["Caption_Caption" + DefaultLanguageCode].ManagedValue = texts[0];
                }
                else
                {
                    bItem.Properties[$"Caption_Caption{m_LanguageCodeResolver.ResolveSystemLanguageCode(texts[0])}"].ManagedValue = texts[1];
                }
            }

            // The business object link is filled only when it is still empty, so a value set
            // earlier is never overwritten.
            if (bItem.Properties["Identifier_BusinessObject_Guid"].Value == null)
            {
                bItem.Properties["Identifier_BusinessObject_Guid"].ManagedValue = "995837f1-b13f-4010-aef1-85d6b56b8797";
            }
        }
    }
}

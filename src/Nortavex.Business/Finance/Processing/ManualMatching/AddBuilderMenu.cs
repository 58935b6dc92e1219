/*
 * Describes one entry of an add-builder menu as an unchangeable set of menu key, caption, picture
 * key and type. It is built through two factories. One is for matching to an existing document and
 * stores that document type's translation key as the caption. The other is for creating a new
 * document and stores an already translated "Create [...]" text as the caption. Two entries count
 * as equal when their menu keys match ignoring case.
 */
using System;
using OblaTec.BW2Browser;
using static Nortavex.Business.Constants;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
	public class AddBuilderMenu
    {
        public AddBuilderMenu(string menuKey, string captionKey, string pictureKey, AddBuilderMenuType type)
        {
            this.MenuKey = menuKey;
            this.CaptionKey = captionKey;
            this.PictureKey = pictureKey;
            this.Type = type;
        }

        public string MenuKey { get; }

        public string CaptionKey { get; }

        public string PictureKey { get; }

        public AddBuilderMenuType Type { get; }

        public static AddBuilderMenu CreateBuilderExistingDocument(string menuKey, string pictureKey, string documentTypeTranslationKey )
        {
            // The translation key is passed through untranslated as the caption key, unlike the
            // new-document factory below.
            return new AddBuilderMenu( menuKey, documentTypeTranslationKey, pictureKey, AddBuilderMenuType.MatchToDocument );
        }

        public static AddBuilderMenu CreateBuilderNewDocument( string menuKey, string pictureKey, string newDocumentTypeTranslationKey )
        {
            LocalizableMessage captionMessage = new LocalizableMessage( translationKey: "FinancialMatchingWizard.Action.Create.NewDocument", text: "Create [{newDocumentType}]" );
            // Fills the {newDocumentType} placeholder from the given translation key before the
            // whole message is translated, so CaptionKey ends up holding display text.
            captionMessage.SetTranslation( textPropertyName: "newDocumentType", documentKey: newDocumentTypeTranslationKey );
            return new AddBuilderMenu( menuKey, LocalizableMessageTranslator.Translate(captionMessage), pictureKey, AddBuilderMenuType.CreateDocument );
        }

        public override int GetHashCode()
        {
            return this.MenuKey.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            AddBuilderMenu abm = obj as AddBuilderMenu;
            // Null and objects of any other type are never equal to an entry.
            if (abm == null)
            {
                return false;
            }
            return string.Compare(abm.MenuKey, this.MenuKey, StringComparison.InvariantCultureIgnoreCase) == 0;
        }
    }
}

/*
 * Menu choice in manual matching: match to a document, create from a document, or create a
 * document.
 */
namespace Nortavex.Business.Finance.Processing.ManualMatching
{
   using OblaTec.BW2Browser;
   using OblaTec.BW2Browser.BusinessObjects;
   using OblaTec.BW2Browser.Database;
   using OblaTec.BusinessSuite;

   using Nortavex.ObjectModel;


   public enum AddBuilderMenuType
   {
      MatchToDocument,

      CreateFromDocument,

      CreateDocument
   }
}

/*
 * Returns an e-mail body with the item's text blocks inserted for a language number;
 * BusinessItemEmailService calls it after filling its template.
 */
namespace Nortavex.Business.Common.ItemEmails
{
   using OblaTec.BW2Browser.BusinessObjects;

   public interface IEmailTextBlockService
   {
      string InsertTextBlocks(string body, BusinessItem item, int languageNumber);
   }
}

/*
 * Builds a search view from the interactive context, an explorer controller and a caption string.
 */
namespace Nortavex.Business.Common.Explorer
{
   using OblaTec.BW2Browser;

   using Nortavex.Controls.Explorer;

   public interface ISearchController
   {
      ISearchView GetView(IInteractive interactive, IExplorerController explorerController, string caption);
   }
}

/*
 * Contract with one awaitable OnStarted call that receives the interactive context and the
 * explorer repository.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer;
using System.Threading.Tasks;

namespace Nortavex.Business.Common.Explorer
{
   public interface IExplorerStartingService
   {
      Task OnStarted(IInteractive interactive, IExplorerRepository repository);
   }
}

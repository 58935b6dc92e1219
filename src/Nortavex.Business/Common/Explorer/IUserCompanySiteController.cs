/*
 * Reports whether the company site is enabled and asynchronously creates its view for an
 * interactive context.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.Controls.CompanySite;

namespace Nortavex.Business.Common.Explorer
{
   public interface IUserCompanySiteController
   {
      bool GetEnabled();

      Task<ICompanySiteView> GetView(IInteractive interactive);
   }
}

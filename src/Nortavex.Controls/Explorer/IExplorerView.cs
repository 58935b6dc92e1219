using OblaTec.BW2Browser;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
	/// <summary>
	/// Main application view interface
	/// </summary>
	public interface IExplorerView : IFormHost
    {
        /// <summary>
        /// Initializes application view
        /// </summary>
        /// <param name="info">Explorer view information</param>
        void Init(ExplorerInfo info);

        /// <summary>
        /// Provides explorer view ribbon interface 
        /// </summary>
        /// <returns></returns>
        IRibbon GetRibbon();

        /// <summary>
        /// Reinits the main view.
        /// </summary>
        Task ReloadView();
    }
}

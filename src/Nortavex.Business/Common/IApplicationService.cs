using OblaTec.BW2Browser;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// Decides whether the application may close.
    /// </summary>
    public interface IApplicationService
    {
        // Zkontroluje, jestli je akce (jakkoliv) uzavíratelná
        bool CanClose(IInteractive interactive, int countOfOpenedOtherForms);
    }
}

namespace Nortavex.Prime.AdminConsole.Controllers
{
    /// <summary>
    /// A controller builds its view from the view factory and answers the view's actions.
    /// </summary>
    public interface IController
    {
    }
}

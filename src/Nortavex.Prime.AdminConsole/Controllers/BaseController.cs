using Nortavex.Prime.AdminConsole.Views;

namespace Nortavex.Prime.AdminConsole.Controllers
{
    /// <inheritdoc cref="IController" />
    internal abstract class BaseController : IController
    {
        /// <summary>
        /// Gets the View factory to create the views
        /// </summary>
        protected IViewFactory ViewFactory { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseController"/> class.
        /// </summary>
        /// <param name="viewFactory">View factory instance.</param>
        public BaseController(IViewFactory viewFactory)
        {
            // Kept for subclasses to create their views; no null check is made here.
            ViewFactory = viewFactory;
        }
    }
}

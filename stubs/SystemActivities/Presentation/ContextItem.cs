// Stand-in for System.Activities.Presentation (no registry serves it): a value the host shares
// with the designer, kept by its type.
namespace System.Activities.Presentation
{
	public abstract class ContextItem
	{
		public abstract Type ItemType { get; }
	}
}

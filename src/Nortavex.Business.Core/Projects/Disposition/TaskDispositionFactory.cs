/*
 * Creates a task disposition for one project, always backed by the dependency-based loader on the
 * current portal.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.Projects.Disposition
{
	public sealed class TaskDispositionFactory
	{
		public static ITaskDisposition GetInstance(long projectId)
		{
			return new TaskDisposition(projectId, new TaskDependencyDispositionLoader(Portal.CurrentInstance));
		}
	}
}

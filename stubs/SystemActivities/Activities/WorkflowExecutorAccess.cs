// Stand-in for System.Activities (not in Mono): what the expression activities of other
// namespaces in this assembly need from the runtime.
namespace System.Activities
{
	internal static class WorkflowExecutorAccess
	{
		public static object Coerce(object value, Type type) => WorkflowExecutor.Coerce(value, type);

		public static Location<T> Typed<T>(Location location) =>
			location as Location<T> ?? new Location<T>(() => location.Value, v => location.Value = WorkflowExecutor.Coerce(v, location.LocationType));
	}
}

// Stand-in for System.Activities (not in Mono): prepares a workflow definition (each activity's
// declarations and its Id: "1" for the root, "1.1", "1.2"... for the body of a composite activity
// and its descendants) and lists an activity's children.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Activities
{
	public static class WorkflowInspectionServices
	{
		public static void CacheMetadata(Activity rootActivity)
		{
			Prepare(rootActivity);
		}

		/// <summary>The activity's children: public ones, then those of its implementation.</summary>
		public static IEnumerable<Activity> GetActivities(Activity activity)
		{
			var metadata = activity.Metadata;
			return metadata.Children.Concat(metadata.ImplementationChildren.Where(c => !(c is ActivityWithResult) || c == activity.ImplementationRoot)).ToList();
		}

		internal static Dictionary<string, Activity> Prepare(Activity root)
		{
			var map = new Dictionary<string, Activity>();
			var counters = new Dictionary<string, int>();
			root.Id = "1";
			map[root.Id] = root;
			Assign(root, "", map, counters, new HashSet<Activity> { root });
			return map;
		}

		private static void Assign(Activity activity, string space, Dictionary<string, Activity> map, Dictionary<string, int> counters, HashSet<Activity> done)
		{
			var metadata = activity.Metadata;
			foreach (var child in metadata.Children)
				Visit(child, space, map, counters, done);
			// The body of a composite activity numbers its own activities under the composite's Id.
			string inner = activity.Id + ".";
			foreach (var child in metadata.ImplementationChildren)
				Visit(child, child == activity.ImplementationRoot ? inner : space, map, counters, done);
			foreach (var variable in metadata.Variables.Concat(metadata.ImplementationVariables))
				if (variable.Default != null)
					Visit(variable.Default, space, map, counters, done);
		}

		private static void Visit(Activity child, string space, Dictionary<string, Activity> map, Dictionary<string, int> counters, HashSet<Activity> done)
		{
			if (!done.Add(child))
				return;
			counters.TryGetValue(space, out int n);
			if (space == "" && n == 0)
				n = 1; // "1" is the root
			counters[space] = ++n;
			child.Id = space + n.ToString(CultureInfo.InvariantCulture);
			map[child.Id] = child;
			Assign(child, space, map, counters, done);
		}
	}
}

// Stand-in for System.Activities.Debugger (not in Mono): where an activity stands in its XAML
// definition, used to show a running instance's current activity in the designer.
using System.Activities;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace System.Activities.Debugger
{
	public class SourceLocation
	{
		public SourceLocation(string fileName, int startLine, int startColumn, int endLine, int endColumn)
		{
			FileName = fileName;
			StartLine = startLine;
			StartColumn = startColumn;
			EndLine = endLine;
			EndColumn = endColumn;
		}

		public SourceLocation(string fileName, int line)
			: this(fileName, line, 1, line, int.MaxValue)
		{
		}

		public string FileName { get; }
		public int StartLine { get; }
		public int StartColumn { get; }
		public int EndLine { get; }
		public int EndColumn { get; }

		public override bool Equals(object obj) => obj is SourceLocation other && other.FileName == FileName && other.StartLine == StartLine && other.StartColumn == StartColumn && other.EndLine == EndLine && other.EndColumn == EndColumn;

		public override int GetHashCode() => (FileName?.GetHashCode() ?? 0) ^ StartLine ^ (StartColumn << 8);

		public override string ToString() => $"{FileName}({StartLine},{StartColumn})";
	}

	/// <summary>A designer's model of a workflow that can give the workflow's root activity.</summary>
	public interface IDebuggableWorkflowTree
	{
		Activity GetWorkflowRoot();
	}

	public static class SourceLocationProvider
	{
		/// <summary>Where each activity read from XAML stood (line and column of its element).</summary>
		private static readonly ConditionalWeakTable<object, SourceLocation> Locations = new ConditionalWeakTable<object, SourceLocation>();

		internal static void Remember(object element, SourceLocation location)
		{
			Locations.Remove(element);
			Locations.Add(element, location);
		}

		/// <summary>
		/// Maps each activity of <paramref name="rootActivity1"/> to the source location of the
		/// activity at the same place in <paramref name="rootActivity2"/>; both trees must come from
		/// the same definition.
		/// </summary>
		public static void CollectMapping(Activity rootActivity1, Activity rootActivity2, Dictionary<object, SourceLocation> mapping, string path)
		{
			var first = PreOrder(rootActivity1).ToList();
			var second = PreOrder(rootActivity2).ToList();
			for (int i = 0; i < first.Count && i < second.Count; i++)
			{
				if (!Locations.TryGetValue(second[i], out var location))
					location = new SourceLocation(path, i + 1);
				mapping[first[i]] = location;
			}
		}

		private static IEnumerable<Activity> PreOrder(Activity root)
		{
			if (root == null)
				yield break;
			WorkflowInspectionServices.CacheMetadata(root);
			var seen = new HashSet<Activity>();
			var pending = new Stack<Activity>();
			pending.Push(root);
			while (pending.Count > 0)
			{
				var activity = pending.Pop();
				if (!seen.Add(activity))
					continue;
				yield return activity;
				foreach (var child in WorkflowInspectionServices.GetActivities(activity).Where(c => !(c is ActivityWithResult) || c.GetType().Namespace == "System.Activities.Statements").Reverse())
					pending.Push(child);
			}
		}
	}
}

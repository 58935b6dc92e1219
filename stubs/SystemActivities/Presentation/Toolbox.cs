// Stand-in for System.Activities.Presentation.Toolbox (no registry serves it): the list of
// activities a workflow can be built from, by category.
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;

namespace System.Activities.Presentation.Toolbox
{
	public class ToolboxControl : TreeView
	{
		public ToolboxControl()
		{
			Categories.CollectionChanged += (sender, e) =>
			{
				Items.Clear();
				foreach (var category in Categories)
				{
					var node = new TreeViewItem { Header = category.CategoryName, IsExpanded = true };
					foreach (var tool in category.Tools)
						node.Items.Add(new TreeViewItem { Header = tool.DisplayName, Tag = tool });
					Items.Add(node);
				}
			};
		}

		public ObservableCollection<ToolboxCategory> Categories { get; } = new ObservableCollection<ToolboxCategory>();
	}

	public sealed class ToolboxCategory
	{
		public ToolboxCategory(string name)
		{
			CategoryName = name;
		}

		public string CategoryName { get; set; }

		public Collection<ToolboxItemWrapper> Tools { get; } = new Collection<ToolboxItemWrapper>();

		public void Add(ToolboxItemWrapper tool) => Tools.Add(tool);
	}

	public sealed class ToolboxItemWrapper
	{
		public ToolboxItemWrapper(string toolName, string assemblyName, string bitmapName, string displayName)
		{
			ToolName = toolName;
			AssemblyName = assemblyName;
			BitmapName = bitmapName;
			DisplayName = displayName ?? toolName?.Split('.').Last();
		}

		public string ToolName { get; }

		public string AssemblyName { get; }

		public string BitmapName { get; }

		public string DisplayName { get; }
	}
}

namespace System.Activities.Core.Presentation
{
	/// <summary>Registers the designers of the built-in activities (the text view needs none).</summary>
	public sealed class DesignerMetadata
	{
		public void Register()
		{
		}
	}

	/// <summary>The toolbox entry for a state machine's final state.</summary>
	public sealed class FinalState
	{
	}
}

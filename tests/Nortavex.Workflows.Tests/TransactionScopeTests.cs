using System.Activities;
using System.Activities.XamlIntegration;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.Text;
using System.Xaml;
using OblaTec.BW2Browser.Database;
using Xunit;

namespace Nortavex.Workflows.Tests
{
	public class TransactionScopeTests
	{
		/// <summary>A workflow as the definitions hold it: XAML with the suite's activities.</summary>
		private const string Workflow = @"<Activity x:Class=""Tests.Scope"" xmlns=""http://schemas.microsoft.com/netfx/2009/xaml/activities"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" xmlns:nwa=""clr-namespace:Nortavex.Workflows.Actions;assembly=Nortavex.Workflows"">
  <x:Members>
    <x:Property Name=""Batch"" Type=""InOutArgument(x:Object)"" />
    <x:Property Name=""Trace"" Type=""OutArgument(x:String)"" />
  </x:Members>
  <nwa:TransactionScope Dbs=""[Batch]"">
    <nwa:TransactionScope.Activities>
      <Assign x:TypeArguments=""x:String"" To=""[Trace]"" Value=""first"" />
      <Assign x:TypeArguments=""x:String"" To=""[Trace]"" Value=""[Trace &amp; &quot;, second&quot;]"" />
    </nwa:TransactionScope.Activities>
  </nwa:TransactionScope>
</Activity>";

		[Fact]
		public void Scope_runs_its_activities_in_order_inside_the_outer_batch_without_executing_it()
		{
			// A batch handed in by the caller: the scope must leave executing it to its owner (this
			// one can't execute: it has no portal).
			var outer = (DBScript)FormatterServices.GetUninitializedObject(typeof(DBScript));
			Activity workflow;
			using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(Workflow)))
				workflow = ActivityXamlServices.Load(new XamlXmlReader(stream, new XamlXmlReaderSettings()), new ActivityXamlServicesSettings());

			var outputs = WorkflowInvoker.Invoke(workflow, new Dictionary<string, object> { { "Batch", outer } });

			Assert.Equal("first, second", outputs["Trace"]);
			Assert.Same(outer, outputs["Batch"]);
		}
	}
}

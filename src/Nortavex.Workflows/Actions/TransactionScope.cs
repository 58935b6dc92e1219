/*
 * Runs its child activities one after another, each starting only when the previous one completes.
 * If no script comes in through Dbs, the scope creates a DBScript that commits all transactions
 * when executed. It passes that script to the children through Dbs, then executes, disposes and
 * clears it after the last child. A script already supplied by an enclosing scope is left for that
 * scope to run, so nested scopes share one script.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Activities;
using System.Activities.Presentation;
using System.Activities.Statements;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows.Actions
{
	[Designer("System.Activities.Core.Presentation.SequenceDesigner, System.Activities.Core.Presentation")]
	public sealed class TransactionScope : NativeActivity
	{
		public InOutArgument<object> Dbs { get; set; }

		public TransactionScope()
		{
			children = new Collection<Activity>();
			variables = new Collection<Variable>();
			currentIndex = new Variable<int>();
			outerDbs = new Variable<bool>();
		}

		[Browsable(false)]
		public Collection<Activity> Activities
		{
			get { return children; }
		}

		[Browsable(false)]
		public Collection<Variable> Variables
		{
			get { return variables; }
		}

		protected override void CacheMetadata(NativeActivityMetadata metadata)
		{
			base.CacheMetadata(metadata);

			metadata.AddImplementationVariable(currentIndex);
			metadata.AddImplementationVariable(outerDbs);
			metadata.SetVariablesCollection(variables);
			metadata.SetChildrenCollection(Activities);
		}

		protected override void Execute(NativeActivityContext context)
		{
			// The flag is kept in a workflow variable because the completion path runs in later
			// callbacks and must know whether this scope owns the script.
			bool isOuter = Dbs.Get(context) != null;
			outerDbs.Set(context, isOuter);

			if (!isOuter) {
				DBScript dbs = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript();
				dbs.AddCommitAllTransactionsOnExecute();
				Dbs.Set(context, dbs);
			}
			InternalExecute(context, null);
		}

		private void InternalExecute(NativeActivityContext context, ActivityInstance instance)
		{
			int index = currentIndex.Get(context);

			// This is reached once every child has completed, or at once when Activities is empty,
			// so an empty scope still runs its own script. For example, with 3 children the index
			// goes 0, 1, 2, and the fourth call sees 3.
			if (index == Activities.Count) {

				if (!outerDbs.Get(context)) {
					DBScript dbs = (DBScript)Dbs.Get(context);
					dbs.Execute();

					dbs.Dispose();

					// Resetting the argument keeps the disposed script from being handed back
					// through Dbs.
					Dbs.Set(context, null);
				}
				return;
			}

			if (onChildComplete == null) {
				onChildComplete = InternalExecute;
			}

			Activity child = Activities[index];
			// Each child's completion calls this method again, which schedules the next child.
			context.ScheduleActivity(child, onChildComplete);

			// The index moves on after scheduling, so the next callback picks up the following
			// child.
			currentIndex.Set(context, ++index);
		}

		Collection<Activity> children;
		Collection<Variable> variables;
		Variable<int> currentIndex;
		Variable<bool> outerDbs;
		CompletionCallback onChildComplete;
	}
}

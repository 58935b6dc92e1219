/*
 * Hands its business object to ActivityUtils.SaveObject, treating any non-null Dbs as an outer
 * transaction. In that case ActivityUtils saves nothing, so the save and the UpdateEvent happen
 * only when Dbs is null.
 */
using System.Activities;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows.Actions
{
    public sealed class SaveObject : NativeActivity
    {
        public InArgument<object> BusinessObject
        {
            get;
            set;
        }

        public InArgument<object> Dbs
        {
            get;
            set;
        }

        protected override void Execute(NativeActivityContext context)
        {
            var dbs = Dbs.Get(context);
            var bo = BusinessObject.Get(context);
            var su = new ActivityUtils();
            su.SaveObject((BusinessItem)bo, dbs != null);
        }
    }
}

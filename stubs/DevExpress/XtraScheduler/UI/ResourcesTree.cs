// Stand-in for DevExpress.XtraScheduler.UI.ResourcesTree (no registry serves DevExpress): a tree
// list of a scheduler's resources, nested by their parent ids, filled again whenever the
// scheduler's storage changes.
using System;
using System.Linq;
using DevExpress.XtraTreeList;
using DevExpress.XtraTreeList.Columns;

namespace DevExpress.XtraScheduler.UI
{
    public class ResourcesTree : TreeList
    {
        private SchedulerControl schedulerControl;

        public SchedulerControl SchedulerControl
        {
            get => schedulerControl;
            set
            {
                if (schedulerControl?.DataStorage != null)
                {
                    schedulerControl.DataStorage.AppointmentsChanged -= OnStorageChanged;
                }

                schedulerControl = value;
                if (schedulerControl?.DataStorage != null)
                {
                    schedulerControl.DataStorage.AppointmentsChanged += OnStorageChanged;
                }

                ShowResources();
            }
        }

        private void OnStorageChanged(object sender, EventArgs e)
        {
            ShowResources();
        }

        /// <summary>Shows the storage's resource rows, nested through the resource mappings.</summary>
        private void ShowResources()
        {
            var resources = schedulerControl?.DataStorage?.Resources;
            if (resources == null)
            {
                return;
            }

            KeyFieldName = resources.Mappings.Id;
            ParentFieldName = resources.Mappings.ParentId;
            DataSource = resources.Items.Select(r => r.RowHandle).Where(r => r != null).ToList();
        }
    }

    public class ResourceTreeColumn : TreeListColumn
    {
    }
}

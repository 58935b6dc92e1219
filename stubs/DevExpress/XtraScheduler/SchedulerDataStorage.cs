// Stand-in for DevExpress.XtraScheduler.SchedulerDataStorage and SchedulerStorage (no registry
// serves DevExpress): the appointments, resources and appointment dependencies of a scheduler.
// With a data source each is made from its rows through the mappings (and the custom field
// mappings) and made again when the list changes; they may also be made and added in code.
// GetAppointments lists the appointments that meet an interval, by start. BeginUpdate/EndUpdate
// hold the change notice back until the end.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

namespace DevExpress.XtraScheduler
{
    public class SchedulerDataStorage : Component, ISupportInitialize
    {
        private int updateLevel;
        private bool changedWhileLocked;

        public SchedulerDataStorage()
        {
            Appointments = new AppointmentDataStorage(this);
            Resources = new ResourceDataStorage(this);
            AppointmentDependencies = new AppointmentDependencyStorage(this);
        }

        public SchedulerDataStorage(IContainer container)
            : this()
        {
            container?.Add(this);
        }

        /// <summary>Raised when the appointments or resources change.</summary>
        public event EventHandler AppointmentsChanged;

        /// <summary>Raised before an appointment is deleted by the user; Cancel keeps it.</summary>
        public event PersistentObjectCancelEventHandler AppointmentDeleting;

        public AppointmentDataStorage Appointments { get; }

        public ResourceDataStorage Resources { get; }

        public AppointmentDependencyStorage AppointmentDependencies { get; }

        public LabelStorage Labels { get; } = new LabelStorage();

        public bool EnableReminders { get; set; } = true;

        public Appointment CreateAppointment(AppointmentType type)
        {
            return new Appointment(type);
        }

        public Appointment CreateAppointment(AppointmentType type, DateTime start, DateTime end, string subject)
        {
            return new Appointment(type) { Start = start, End = end, Subject = subject };
        }

        public void SetAppointmentId(Appointment appointment, object id)
        {
            appointment.Id = id;
        }

        /// <summary>The appointments that meet the interval, ordered by start.</summary>
        public List<Appointment> GetAppointments(TimeInterval interval)
        {
            // Recurring series are not expanded into occurrences in this stub: only stored items
            // whose own interval meets the one given are returned, whereas DevExpress also returns
            // the occurrences of a recurring series that fall in the interval.
            return Appointments.Items.Where(a => !a.IsDisposed && a.Interval.IntersectsWith(interval)).OrderBy(a => a.Start).ToList();
        }

        public List<Appointment> GetAppointments(DateTime start, DateTime end)
        {
            return GetAppointments(new TimeInterval(start, end));
        }

        /// <summary>Deletes the appointment unless an AppointmentDeleting handler cancels; true when deleted.</summary>
        public bool DeleteAppointment(Appointment appointment)
        {
            var e = new PersistentObjectCancelEventArgs(appointment);
            AppointmentDeleting?.Invoke(this, e);
            if (e.Cancel)
            {
                return false;
            }

            Appointments.Remove(appointment);
            appointment.Delete();
            return true;
        }

        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0 && changedWhileLocked)
            {
                changedWhileLocked = false;
                AppointmentsChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        public void BeginInit()
        {
            Appointments.Loading = true;
            Resources.Loading = true;
        }

        public void EndInit()
        {
            Appointments.Loading = false;
            Resources.Loading = false;
            Resources.Reload();
            Appointments.Reload();
        }

        internal void OnAppointmentsChanged()
        {
            if (updateLevel > 0)
            {
                changedWhileLocked = true;
                return;
            }

            AppointmentsChanged?.Invoke(this, EventArgs.Empty);
        }
    }

    public class SchedulerStorage : SchedulerDataStorage
    {
        public SchedulerStorage()
        {
        }

        public SchedulerStorage(IContainer container)
            : base(container)
        {
        }
    }

    /// <summary>Reads rows of a list (or list source) through member names.</summary>
    internal static class RowReader
    {
        public static IEnumerable Rows(object dataSource)
        {
            return (dataSource is IListSource source ? source.GetList() : dataSource as IEnumerable) ?? new object[0];
        }

        public static object Read(object row, string member)
        {
            return string.IsNullOrEmpty(member) ? null : TypeDescriptor.GetProperties(row).Find(member, true)?.GetValue(row);
        }
    }

    public class AppointmentDataStorage
    {
        private readonly SchedulerDataStorage storage;
        private object dataSource;
        private IBindingList boundList;

        internal AppointmentDataStorage(SchedulerDataStorage storage)
        {
            this.storage = storage;
            Items = new AppointmentCollection(storage);
        }

        public AppointmentCollection Items { get; }

        public int Count => Items.Count;

        public Appointment this[int index] => Items[index];

        public AppointmentMappingInfo Mappings { get; } = new AppointmentMappingInfo();

        public AppointmentCustomFieldMappingCollection CustomFieldMappings { get; } = new AppointmentCustomFieldMappingCollection();

        internal bool Loading { get; set; }

        /// <summary>A list (or list source) whose rows become the appointments.</summary>
        public object DataSource
        {
            get => dataSource;
            set
            {
                if (boundList != null)
                {
                    boundList.ListChanged -= OnListChanged;
                }

                dataSource = value;
                boundList = value as IBindingList;
                if (boundList != null)
                {
                    boundList.ListChanged += OnListChanged;
                }

                Reload();
            }
        }

        public Appointment CreateAppointment(AppointmentType type, DateTime start, TimeSpan duration, string subject)
        {
            return new Appointment(type) { Start = start, End = start + duration, Subject = subject };
        }

        public void Add(Appointment appointment)
        {
            Items.Add(appointment);
        }

        public void AddRange(Appointment[] appointments)
        {
            storage.BeginUpdate();
            try
            {
                foreach (var appointment in appointments)
                {
                    Items.Add(appointment);
                }
            }
            finally
            {
                storage.EndUpdate();
            }
        }

        public void Remove(Appointment appointment)
        {
            Items.Remove(appointment);
        }

        public void Clear()
        {
            Items.Clear();
        }

        /// <summary>Makes the appointments again from the data source's rows.</summary>
        internal void Reload()
        {
            if (Loading || dataSource == null)
            {
                return;
            }

            storage.BeginUpdate();
            try
            {
                Items.Clear();
                foreach (var row in RowReader.Rows(dataSource))
                {
                    if (row != null)
                    {
                        Items.Add(FromRow(row));
                    }
                }
            }
            finally
            {
                storage.EndUpdate();
            }
        }

        private Appointment FromRow(object row)
        {
            var appointment = new Appointment(AppointmentType.Normal) { RowHandle = row };
            appointment.Start = RowReader.Read(row, Mappings.Start) is DateTime start ? start : DateTime.MinValue;
            appointment.End = RowReader.Read(row, Mappings.End) is DateTime end ? end : appointment.Start;
            appointment.Subject = RowReader.Read(row, Mappings.Subject)?.ToString();
            appointment.Description = RowReader.Read(row, Mappings.Description)?.ToString();
            appointment.Id = RowReader.Read(row, Mappings.AppointmentId);
            appointment.ResourceId = RowReader.Read(row, Mappings.ResourceId);
            appointment.StatusKey = RowReader.Read(row, Mappings.Status);
            appointment.PercentComplete = Convert.ToInt32(RowReader.Read(row, Mappings.PercentComplete) ?? 0);
            foreach (var mapping in CustomFieldMappings)
            {
                appointment.CustomFields[mapping.Name] = RowReader.Read(row, mapping.Member);
            }

            return appointment;
        }

        private void OnListChanged(object sender, ListChangedEventArgs e)
        {
            Reload();
        }
    }

    public class AppointmentCollection : Collection<Appointment>
    {
        private readonly SchedulerDataStorage storage;

        internal AppointmentCollection(SchedulerDataStorage storage)
        {
            this.storage = storage;
        }

        protected override void InsertItem(int index, Appointment item)
        {
            base.InsertItem(index, item);
            storage.OnAppointmentsChanged();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            storage.OnAppointmentsChanged();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            storage.OnAppointmentsChanged();
        }
    }

    /// <summary>The rows of a timeline or Gantt view.</summary>
    public class ResourceDataStorage
    {
        private readonly SchedulerDataStorage storage;
        private object dataSource;

        internal ResourceDataStorage(SchedulerDataStorage storage)
        {
            this.storage = storage;
        }

        public List<Resource> Items { get; } = new List<Resource>();

        public int Count => Items.Count;

        public ResourceMappingInfo Mappings { get; } = new ResourceMappingInfo();

        internal bool Loading { get; set; }

        public object DataSource
        {
            get => dataSource;
            set
            {
                dataSource = value;
                Reload();
            }
        }

        public Resource CreateResource(object id, string caption)
        {
            return new Resource(id, caption);
        }

        public void Add(Resource resource)
        {
            Items.Add(resource);
            storage.OnAppointmentsChanged();
        }

        public void Clear()
        {
            Items.Clear();
            storage.OnAppointmentsChanged();
        }

        internal void Reload()
        {
            if (Loading || dataSource == null)
            {
                return;
            }

            Items.Clear();
            foreach (var row in RowReader.Rows(dataSource))
            {
                Items.Add(new Resource(RowReader.Read(row, Mappings.Id), RowReader.Read(row, Mappings.Caption)?.ToString())
                {
                    ParentId = RowReader.Read(row, Mappings.ParentId),
                    RowHandle = row,
                });
            }

            storage.OnAppointmentsChanged();
        }
    }

    public class ResourceMappingInfo
    {
        public string Id { get; set; }

        public string Caption { get; set; }

        public string ParentId { get; set; }
    }

    /// <summary>Which member of a data row holds each appointment property.</summary>
    public class AppointmentMappingInfo
    {
        public string Start { get; set; }

        public string End { get; set; }

        public string Subject { get; set; }

        public string Description { get; set; }

        public string AppointmentId { get; set; }

        public string ResourceId { get; set; }

        public string Status { get; set; }

        public string PercentComplete { get; set; }
    }

    public class AppointmentCustomFieldMapping
    {
        public AppointmentCustomFieldMapping(string name, string member)
            : this(name, member, FieldValueType.None)
        {
        }

        /// <summary>
        /// The valueType argument is dropped in this stub, so custom field values keep whatever
        /// type the row member has; in DevExpress the mapping keeps it as its ValueType.
        /// </summary>
        public AppointmentCustomFieldMapping(string name, string member, FieldValueType valueType)
        {
            Name = name;
            Member = member;
        }

        public string Name { get; }

        public string Member { get; }
    }

    public enum FieldValueType
    {
        None,
        Object,
        String,
        Integer,
        Boolean,
        DateTime,
        Decimal,
    }

    public class AppointmentCustomFieldMappingCollection : Collection<AppointmentCustomFieldMapping>
    {
    }

    public class AppointmentDependencyStorage
    {
        private readonly SchedulerDataStorage storage;
        private object dataSource;

        internal AppointmentDependencyStorage(SchedulerDataStorage storage)
        {
            this.storage = storage;
        }

        /// <summary>
        /// AutoReload is never read in this stub: the dependencies are built once when DataSource
        /// is set, and later changes to that list are not picked up, whereas in DevExpress a true
        /// AutoReload reloads the storage when the bound list changes.
        /// </summary>
        public bool AutoReload { get; set; } = true;

        public AppointmentDependencyMappingInfo Mappings { get; } = new AppointmentDependencyMappingInfo();

        public List<AppointmentDependency> Items { get; } = new List<AppointmentDependency>();

        public object DataSource
        {
            get => dataSource;
            set
            {
                dataSource = value;
                Items.Clear();
                foreach (var row in RowReader.Rows(value))
                {
                    Items.Add(new AppointmentDependency(RowReader.Read(row, Mappings.ParentId), RowReader.Read(row, Mappings.DependentId)));
                }

                storage.OnAppointmentsChanged();
            }
        }
    }

    public class AppointmentDependencyMappingInfo
    {
        public string ParentId { get; set; }

        public string DependentId { get; set; }
    }

    public class LabelStorage
    {
        public LabelMappingInfo Mappings { get; } = new LabelMappingInfo();
    }

    public class LabelMappingInfo
    {
        public string DisplayName { get; set; }

        public string Id { get; set; }

        public string MenuCaption { get; set; }

        public string Color { get; set; }
    }

    public delegate void PersistentObjectCancelEventHandler(object sender, PersistentObjectCancelEventArgs e);

    public class PersistentObjectCancelEventArgs : CancelEventArgs
    {
        public PersistentObjectCancelEventArgs(Appointment obj)
        {
            Object = obj;
        }

        public Appointment Object { get; }
    }
}

// Stand-in for DevExpress.XtraScheduler.SchedulerDataStorage and SchedulerStorage (no registry
// serves DevExpress): the appointments of a scheduler. With a data source the appointments are
// made from its rows through the mappings (start, end, subject, description, all day, id and
// the custom field mappings) and made again when the list changes; appointments may also be
// made and added in code. GetAppointments lists those that meet an interval, by start.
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
        public SchedulerDataStorage()
        {
            Appointments = new AppointmentDataStorage(this);
        }

        public SchedulerDataStorage(IContainer container)
            : this()
        {
            container?.Add(this);
        }

        /// <summary>Raised when the appointments change.</summary>
        public event EventHandler AppointmentsChanged;

        public AppointmentDataStorage Appointments { get; }

        public AppointmentDependencyStorage AppointmentDependencies { get; } = new AppointmentDependencyStorage();

        public LabelStorage Labels { get; } = new LabelStorage();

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
            return Appointments.Items.Where(a => !a.IsDisposed && a.Interval.IntersectsWith(interval)).OrderBy(a => a.Start).ToList();
        }

        public List<Appointment> GetAppointments(DateTime start, DateTime end)
        {
            return GetAppointments(new TimeInterval(start, end));
        }

        public void BeginInit()
        {
            Appointments.Loading = true;
        }

        public void EndInit()
        {
            Appointments.Loading = false;
            Appointments.Reload();
        }

        internal void OnAppointmentsChanged()
        {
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

        public void Add(Appointment appointment)
        {
            Items.Add(appointment);
        }

        public void AddRange(Appointment[] appointments)
        {
            foreach (var appointment in appointments)
            {
                Items.Add(appointment);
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

            var list = dataSource is IListSource source ? source.GetList() : dataSource as IEnumerable;
            Items.Clear();
            if (list == null)
            {
                return;
            }

            foreach (var row in list)
            {
                if (row == null)
                {
                    continue;
                }

                var appointment = new Appointment(AppointmentType.Normal) { RowHandle = row };
                var properties = TypeDescriptor.GetProperties(row);
                object Read(string member) => string.IsNullOrEmpty(member) ? null : properties.Find(member, true)?.GetValue(row);
                appointment.Start = Read(Mappings.Start) is DateTime start ? start : DateTime.MinValue;
                appointment.End = Read(Mappings.End) is DateTime end ? end : appointment.Start;
                appointment.Subject = Read(Mappings.Subject)?.ToString();
                appointment.Description = Read(Mappings.Description)?.ToString();
                appointment.Location = Read(Mappings.Location)?.ToString();
                appointment.AllDay = Read(Mappings.AllDay) is bool allDay && allDay;
                appointment.Id = Read(Mappings.AppointmentId);
                appointment.ResourceId = Read(Mappings.ResourceId);
                appointment.StatusKey = Read(Mappings.Status);
                appointment.LabelKey = Read(Mappings.Label);
                foreach (var mapping in CustomFieldMappings)
                {
                    appointment.CustomFields[mapping.Name] = Read(mapping.Member);
                }

                Items.Add(appointment);
            }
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

    /// <summary>Which member of a data row holds each appointment property.</summary>
    public class AppointmentMappingInfo
    {
        public string Start { get; set; }

        public string End { get; set; }

        public string Subject { get; set; }

        public string Description { get; set; }

        public string Location { get; set; }

        public string AllDay { get; set; }

        public string AppointmentId { get; set; }

        public string ResourceId { get; set; }

        public string Status { get; set; }

        public string Label { get; set; }

        public string Type { get; set; }
    }

    public class AppointmentCustomFieldMapping
    {
        public AppointmentCustomFieldMapping(string name, string member)
        {
            Name = name;
            Member = member;
        }

        public string Name { get; }

        public string Member { get; }
    }

    public class AppointmentCustomFieldMappingCollection : Collection<AppointmentCustomFieldMapping>
    {
    }

    public class AppointmentDependencyStorage
    {
        public bool AutoReload { get; set; } = true;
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
}

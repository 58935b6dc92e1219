/*
 * Translates between the web-service entities in Nortavex.WS.Entities and the flat mobile entities
 * of this namespace, with one extension method per type and direction. Going to the mobile side,
 * each nested link object (address, contact, project, employee, sensitivity and the like) is
 * flattened into an id plus a display name, and is skipped when the link is null. Going back to
 * the service, most link objects are rebuilt from that id only when it is non-zero. Dates reach
 * the mobile side as whole Unix seconds through ConvertToUnixTime and return through
 * ConvertFromUnixTime, with 0 meaning "no date" in both directions. Durations are held on the
 * mobile side as minutes multiplied by UnixTicksInMinutes, and every public method returns a newly
 * created object without touching any shared state.
 */
using System;
using System.Diagnostics;
using Nortavex.WS.Entities;

namespace Nortavex.Mobile.Entities
{
    /// <summary>
    /// Every method is an extension on a concrete entity type, so the overload of
    /// ConvertToMobileEntity, ConvertToMobileEntities or ConvertToWSEntity that runs is chosen by
    /// the static type of the receiver.
    /// </summary>
    public static class EntityConversionExtensions
    {
        /// <summary>
        /// Scale factor for the mobile duration fields: preprocessing and postprocessing are stored
        /// as minutes times this value and divided by it on the way back, so 15 minutes becomes
        /// 9,000,000 and 9,000,000 becomes 15 again. Changing it changes every duration value
        /// exchanged with the mobile side.
        /// </summary>
        public const Int64 UnixTicksInMinutes = 600000L;

        /// <summary>
        /// DebuggerStepThrough makes the debugger step over these two helpers instead of into them;
        /// it does not affect the results.
        /// </summary>
        [DebuggerStepThrough]
        public static Int64 ConvertToUnixTime(DateTime date)
        {
            // The epoch is built with an unspecified kind, and subtracting DateTime values ignores
            // Kind, so correctness rests on date.ToUniversalTime(), which treats a Local or
            // Unspecified input as local time and shifts it to UTC first.
            DateTime zeroDate = new DateTime(1970, 01, 01, 0, 0, 0, 0);
            TimeSpan unixDate = date.ToUniversalTime() - zeroDate;
            // Floor rounds toward negative infinity: 90.7 seconds after the epoch gives 90, while
            // -0.5 seconds gives -1, which the next check turns into 0.
            Int64 epoch = (Int64)Math.Floor(unixDate.TotalSeconds);
            // Any instant at or before the epoch, DateTime.MinValue included, collapses to 0, so 0
            // doubles as the "no date" marker that ConvertFromUnixTime maps back to
            // DateTime.MinValue, and dates before 1970 cannot be carried.
            if (epoch <= 0)
                return 0;
            return epoch;
        }
        /// <summary>
        /// Inverse of ConvertToUnixTime: 0 yields DateTime.MinValue, and any other value is added
        /// as seconds to the epoch, which ToLocalTime treats as UTC, so the result has Kind Local.
        /// For example, 86400 is 1970-01-02 00:00 UTC, returned in the local time zone.
        /// </summary>
        [DebuggerStepThrough]
        public static DateTime ConvertFromUnixTime(Int64 unixdate)
        {
            if (unixdate == 0)
                return DateTime.MinValue;
            DateTime zeroDate = new DateTime(1970, 01, 01, 0, 0, 0, 0);
            DateTime date = zeroDate.AddSeconds(unixdate).ToLocalTime();
            return date;
        }

        /// <summary>
        /// Copies each title entry into the mobile TitleList by id, name, subName and modified; the
        /// list must not be null, because foreach dereferences it.
        /// </summary>
        public static TitleList ConvertToMobileEntities(this Nortavex.WS.Entities.TitleList list)
        {
            TitleList result = new TitleList();
            foreach (var item in list)
            {
                result.Add(item.id, item.name, item.subName, item.modified);
            }
            return result;
        }
        /// <summary>
        /// Single-item form of the list conversion above, using the same four values.
        /// </summary>
        public static TitleListItem ConvertToMobileEntity(this Nortavex.WS.Entities.TitleListItem item)
        {
            return new TitleListItem(item.id, item.name, item.subName, item.modified);
        }
        /// <summary>
        /// The date is assigned to the Int64 field as it stands, without going through
        /// ConvertToUnixTime.
        /// </summary>
        public static ModificationResult ConvertToMobileEntity(this Nortavex.WS.Entities.ModificationResult item)
        {
            return new ModificationResult() { id = item.id, date = item.date };
        }

        /// <summary>
        /// The owner, creator and modifier employees are each flattened into an id and a name; when
        /// one of them is null, its pair stays at the defaults.
        /// </summary>
        public static DocumentInfo ConvertToMobileEntity(this Nortavex.WS.Entities.DocumentInfo item)
        {
            var result = new DocumentInfo();
            result.id = item.id;
            result.modified = item.modified;
            result.name = item.name;
            result.subject = item.subject;
            result.size = item.size;
            result.version = item.version;
            // For all three employees, the display name comes from subName rather than name.
            if (item.ownerEmployee != null)
            {
                result.ownerEmployeeId = item.ownerEmployee.id;
                result.ownerEmployeeName = item.ownerEmployee.subName;
            }
            if (item.createrEmployee != null)
            {
                result.createrEmployeeId = item.createrEmployee.id;
                result.createrEmployeeName = item.createrEmployee.subName;
            }
            // Both document timestamps become Unix seconds, so a date at or before 1970 arrives as
            // 0.
            result.documentCreated = EntityConversionExtensions.ConvertToUnixTime(item.documentCreated);
            if (item.modifierEmployee != null)
            {
                result.modifierEmployeeId = item.modifierEmployee.id;
                result.modifierEmployeeName = item.modifierEmployee.subName;
            }
            result.documentModified = EntityConversionExtensions.ConvertToUnixTime(item.documentModified);
            result.isFavorite = item.isFavorite;
            return result;
        }
        /// <summary>
        /// Only the ids of country, customer status and supplier status go back to the service; the
        /// display names held on the mobile side (countryName, custStatName, suppStatName) are not
        /// set on the object built here.
        /// </summary>
        public static Nortavex.WS.Entities.Address ConvertToWSEntity(this Address item)
        {
            return new Nortavex.WS.Entities.Address()
            {
                id = item.id,
                name = item.name,
                phone = item.phone,
                fax = item.fax,
                email = item.email,
                web = item.web,
                street = item.street,
                line1 = item.line1,
                line2 = item.line2,
                zip = item.zip,
                city = item.city,
                CountryId = item.countryId,
                CustomerStatusId = item.custStatId,
                SupplierStatusId = item.suppStatId,
                remarks = item.remarks,
                modified = item.modified
            };
        }
        public static Address ConvertToMobileEntity(this Nortavex.WS.Entities.Address item)
        {
            var result = new Address();
            result.id = item.id;
            result.name = item.name;
            result.phone = item.phone;
            result.fax = item.fax;
            result.email = item.email;
            result.web = item.web;
            result.street = item.street;
            result.line1 = item.line1;
            result.line2 = item.line2;
            result.zip = item.zip;
            result.city = item.city;
            // The scalar CountryId is copied only when the country object is present, so an
            // address that has a CountryId but no country object arrives with countryId at its
            // default; the same holds for the two status pairs below.
            if (item.country != null)
            {
                result.countryId = item.CountryId;
                result.countryName = item.country.subName;
            }
            if (item.customerStatus != null)
            {
                result.custStatId = item.CustomerStatusId;
                result.custStatName = item.customerStatus.subName;
            }
            if (item.supplierStatus != null)
            {
                result.suppStatId = item.SupplierStatusId;
                result.suppStatName = item.supplierStatus.subName;
            }
            result.remarks = item.remarks;
            result.modified = item.modified;
            return result;
        }

        /// <summary>
        /// Flattens the address, edit status, project and employee links into id and name fields;
        /// each null link leaves its fields at their defaults.
        /// </summary>
        public static SalesDocument ConvertToMobileEntity(this Nortavex.WS.Entities.SalesDocument item)
        {
            var result = new SalesDocument();
            result.id = item.id;
            result.modified = item.modified;
            if (item.address != null)
            {
                result.addressId = item.address.id;
                result.addressName = item.address.name;
                result.addressSubName = item.address.subName;
            }
            result.amountBeforeTax = item.amountBeforeTax;
            result.amountTotal = item.amountTotal;
            // A null date and DateTime.MinValue both leave result.date null. Otherwise SpecifyKind
            // only relabels the value as local without shifting it, so 10:00 stays 10:00, unlike
            // ConvertFromUnixTime, which converts from UTC.
            if ((item.date != null) && (item.date != DateTime.MinValue))
                result.date = DateTime.SpecifyKind(item.date.Value, DateTimeKind.Local);
            if (item.editStatus != null)
            {
                result.editStatusId = item.editStatus.id;
                result.editStatusName = item.editStatus.subName;
            }
            result.number = item.number;
            if (item.project != null)
            {
                result.projectId = item.project.id;
                result.projectName = item.project.subName;
            }
            // The responsible name comes from employee.name, while the other links in this method
            // use subName.
            if (item.employee != null)
            {
                result.responsibleId = item.employee.id;
                result.responsibleName = item.employee.name;
            }
            result.subject = item.subject;
            // The same rule as for date: a null or MinValue yourDate stays null, and otherwise its
            // kind is set to Local.
            if ((item.yourDate != null) && (item.yourDate != DateTime.MinValue))
                result.yourDate = DateTime.SpecifyKind(item.yourDate.Value, DateTimeKind.Local);
            result.yourReference = item.yourReference;
            return result;
        }

        /// <summary>
        /// The service's email field becomes defaultEmail; the remaining fields keep their names.
        /// </summary>
        public static Employee ConvertToMobileEntity(this Nortavex.WS.Entities.Employee item)
        {
            return new Employee()
            {
                id = item.id,
                defaultEmail = item.email,
                firstName = item.firstName,
                lastName = item.lastName,
                modified = item.modified
            };
        }

        /// <summary>
        /// The address becomes an id, name and subName, the country an id and subName, and the
        /// picture only its id; a null link leaves its fields at their defaults.
        /// </summary>
        public static Contact ConvertToMobileEntity(this Nortavex.WS.Entities.Contact item)
        {
            var contact = new Contact();
            contact.id = item.id;
            contact.firstName = item.firstName;
            contact.lastName = item.lastName;
            if (item.address != null)
            {
                contact.addressId = item.address.id;
                contact.addressName = item.address.name;
                contact.addressSubName = item.address.subName;
            }
            contact.phone = item.phone;
            contact.mobilePhone = item.mobilePhone;
            contact.fax = item.fax;
            contact.email = item.email;
            contact.street = item.street;
            contact.zip = item.zip;
            contact.city = item.city;
            if (item.country != null)
            {
                contact.countryId = item.country.id;
                contact.countryName = item.country.subName;
            }
            contact.remarks = item.remarks;
            contact.modified = item.modified;
            contact.title = item.title;
            contact.salutation = item.salutation;
            contact.birthday = item.birthday;
            contact.web = item.web;
            contact.department = item.department;
            contact.jobFunction = item.jobFunction;
            // Only the picture id is carried; the reverse method below sets no picture.
            if (item.picture != null)
            {
                contact.pictureId = item.picture.id;
            }
            return contact;
        }

        /// <summary>
        /// Unlike the activity converters, this always creates the address and country links, even
        /// when addressId or countryId is 0, so the service receives a TitleListItem holding id 0
        /// rather than no link.
        /// </summary>
        public static Nortavex.WS.Entities.Contact ConvertToWSEntity(this Contact item)
        {
            return new Nortavex.WS.Entities.Contact()
            {
                id = item.id,
                firstName = item.firstName,
                lastName = item.lastName,
                address = new Nortavex.WS.Entities.TitleListItem(item.addressId),
                phone = item.phone,
                mobilePhone = item.mobilePhone,
                fax = item.fax,
                email = item.email,
                street = item.street,
                zip = item.zip,
                city = item.city,
                country = new Nortavex.WS.Entities.TitleListItem(item.countryId),
                remarks = item.remarks,
                modified = item.modified,
                title = item.title,
                salutation = item.salutation,
                birthday = item.birthday,
                web = item.web,
                department = item.department,
                jobFunction = item.jobFunction
            };
        }

        public static Appointment ConvertToMobileEntity(this Nortavex.WS.Entities.Appointment item)
        {
            var appointment = new Appointment();
            appointment.id = item.id;
            appointment.modified = item.modified;
            appointment.subject = item.subject;
            appointment.place = item.place;
            // Each nullable service date is converted only when present. A null start, end or
            // reminderDue leaves from, to or notification at its default, and present dates at or
            // before 1970 become 0.
            if (item.start != null)
                appointment.from = EntityConversionExtensions.ConvertToUnixTime(item.start.Value);
            if (item.end != null)
                appointment.to = EntityConversionExtensions.ConvertToUnixTime(item.end.Value);
            // Any appointment type other than AppointmentType.Default counts as recurring. The
            // exact type is not kept, and the reverse method sets no appointmentType.
            appointment.reoccurrance = item.appointmentType != AppointmentType.Default;
            if (item.reminderDue != null)
                appointment.notification = EntityConversionExtensions.ConvertToUnixTime(item.reminderDue.Value);
            appointment.remarks = item.remarks;
            if (item.address != null)
            {
                appointment.addressId = item.address.id;
                appointment.addressName = item.address.name;
                appointment.addressSubName = item.address.subName;
            }
            if (item.contact != null)
            {
                appointment.contactId = item.contact.id;
                appointment.contactName = item.contact.name;
            }
            if (item.project != null)
            {
                appointment.projectId = item.project.id;
                // The project name joins name and subName with "  -  " (two spaces on each side),
                // so "P100" and "Website" give "P100  -  Website"; the reverse methods send this
                // combined text back as the project name.
                appointment.projectName = item.project.name + "  -  " + item.project.subName;
            }
            if (item.projectTask != null)
            {
                appointment.projectTaskId = item.projectTask.id;
                appointment.projectTaskName = item.projectTask.name;
            }
            if (item.sensitivity != null)
            {
                appointment.privateId = item.sensitivity.id;
                appointment.privateName = item.sensitivity.subName;
            }
            if (item.employee != null)
            {
                appointment.employeeId = item.employee.id;
                appointment.employeeName = item.employee.name;
            }
            appointment.isClosed = item.isClosed;
            if (item.showAs != null)
                appointment.showAs = item.showAs.Value;
            // Minute counts are scaled by UnixTicksInMinutes, so 30 minutes become 18,000,000; a
            // null count leaves the field at its default.
            if (item.preprocessingMinutes != null)
                appointment.preprocessing = item.preprocessingMinutes.Value * UnixTicksInMinutes;
            if (item.postprocessingMinutes != null)
                appointment.postprocessing = item.postprocessingMinutes.Value * UnixTicksInMinutes;
            appointment.isAllDay = item.isAllDay;
            appointment.extProperties = item.extProperties;
            return appointment;
        }
        /// <summary>
        /// Every date is converted back unconditionally, so a 0 on the mobile side becomes
        /// DateTime.MinValue in start, end and reminderDue rather than null.
        /// </summary>
        public static Nortavex.WS.Entities.Appointment ConvertToWSEntity(this Appointment item)
        {
            var appointment = new Nortavex.WS.Entities.Appointment();
            appointment.id = item.id;
            appointment.modified = item.modified;
            appointment.subject = item.subject;
            appointment.place = item.place;
            appointment.start = EntityConversionExtensions.ConvertFromUnixTime(item.from);
            appointment.end = EntityConversionExtensions.ConvertFromUnixTime(item.to);
            appointment.reminderDue = EntityConversionExtensions.ConvertFromUnixTime(item.notification);
            appointment.remarks = item.remarks;
            // An id of 0 means no link, and the service reference stays unset; otherwise a
            // TitleListItem is rebuilt from the id and the display name or names held on the
            // mobile side.
            if (item.addressId != 0)
                appointment.address = new Nortavex.WS.Entities.TitleListItem(item.addressId, item.addressName, item.addressSubName);
            if (item.contactId != 0)
                appointment.contact = new Nortavex.WS.Entities.TitleListItem(item.contactId, item.contactName);
            if (item.projectId != 0)
                appointment.project = new Nortavex.WS.Entities.TitleListItem(item.projectId, item.projectName);
            if (item.projectTaskId != 0)
                appointment.projectTask = new Nortavex.WS.Entities.TitleListItem(item.projectTaskId, item.projectTaskName);
            if (item.privateId != 0)
                appointment.sensitivity = new Nortavex.WS.Entities.TitleListItem(item.privateId, item.privateName);
            if (item.employeeId != 0)
                appointment.employee = new Nortavex.WS.Entities.TitleListItem(item.employeeId, item.employeeName);
            appointment.isClosed = item.isClosed;
            appointment.showAs = item.showAs;
            // Integer division truncates: 18,000,000 gives 30 and 18,500,000 also gives 30, so any
            // remainder below one factor's worth is dropped before the cast to int.
            appointment.preprocessingMinutes = (int)(item.preprocessing / UnixTicksInMinutes);
            appointment.postprocessingMinutes = (int)(item.postprocessing / UnixTicksInMinutes);
            appointment.isAllDay = item.isAllDay;
            appointment.extProperties = item.extProperties;
            return appointment;
        }

        /// <summary>
        /// Builds each entry from id, name, subName, start and end as Unix seconds, modified and
        /// the read flag, then adds the display fields. Here start, end and the minute counts are
        /// converted directly, with no null handling.
        /// </summary>
        public static AppointmentTitleList ConvertToMobileEntities(this Nortavex.WS.Entities.AppointmentTitleList list)
        {
            AppointmentTitleList result = new AppointmentTitleList();
            foreach (var item in list)
            {
                var apptObject = new AppointmentTitleListItem(item.id, item.name, item.subName,
                    EntityConversionExtensions.ConvertToUnixTime(item.start), EntityConversionExtensions.ConvertToUnixTime(item.end), item.modified, item.isRead);
                apptObject.showAs = item.showAs;
                apptObject.preprocessing = item.preprocessingMinutes * UnixTicksInMinutes;
                apptObject.postprocessing = item.postprocessingMinutes * UnixTicksInMinutes;
                apptObject.isClosed = item.isClosed;
                apptObject.isAllDay = item.isAllDay;
                apptObject.place = item.place;
                if (item.sensitivity != null)
                {
                    apptObject.privateId = item.sensitivity.id;
                    apptObject.privateName = item.sensitivity.subName;
                }
                // Only the address id and name are copied on this path; there is no
                // addressSubName.
                if (item.address != null)
                {
                    apptObject.addressId = item.address.id;
                    apptObject.addressName = item.address.name;
                }
                result.Add(apptObject);
            }
            return result;
        }

        public static Task ConvertToMobileEntity(this Nortavex.WS.Entities.Task item)
        {
            var task = new Task();
            task.id = item.id;
            task.modified = item.modified;
            task.subject = item.subject;
            // The service start becomes the mobile date field; as with appointments, a null value
            // leaves it at its default.
            if (item.start != null)
                task.date = EntityConversionExtensions.ConvertToUnixTime(item.start.Value);
            if (item.reminderDue != null)
                task.notification = EntityConversionExtensions.ConvertToUnixTime(item.reminderDue.Value);
            task.remarks = item.remarks;
            if (item.address != null)
            {
                task.addressId = item.address.id;
                task.addressName = item.address.name;
                task.addressSubName = item.address.subName;
            }
            if (item.contact != null)
            {
                task.contactId = item.contact.id;
                task.contactName = item.contact.name;
            }
            if (item.project != null)
            {
                task.projectId = item.project.id;
                task.projectName = item.project.name + "  -  " + item.project.subName;
            }
            if (item.projectTask != null)
            {
                task.projectTaskId = item.projectTask.id;
                task.projectTaskName = item.projectTask.name;
            }
            if (item.sensitivity != null)
            {
                task.privateId = item.sensitivity.id;
                task.privateName = item.sensitivity.subName;
            }
            // The service employee link fills the responsible fields, and the reverse method sends
            // them back as the employee link.
            if (item.employee != null)
            {
                task.responsibleId = item.employee.id;
                task.responsibleName = item.employee.name;
            }
            task.isClosed = item.isClosed;
            task.extProperties = item.extProperties;
            return task;
        }
        public static Nortavex.WS.Entities.Task ConvertToWSEntity(this Task item)
        {
            var task = new Nortavex.WS.Entities.Task();
            task.id = item.id;
            task.modified = item.modified;
            task.subject = item.subject;
            // start is always set, so date 0 becomes DateTime.MinValue. The reminder is set only
            // for a positive notification, so 0 and negative values leave reminderDue unset.
            task.start = EntityConversionExtensions.ConvertFromUnixTime(item.date);
            if (item.notification > 0)
                task.reminderDue = EntityConversionExtensions.ConvertFromUnixTime(item.notification);
            task.remarks = item.remarks;
            if (item.addressId != 0)
                task.address = new Nortavex.WS.Entities.TitleListItem(item.addressId, item.addressName, item.addressSubName);
            if (item.contactId != 0)
                task.contact = new Nortavex.WS.Entities.TitleListItem(item.contactId, item.contactName);
            if (item.projectId != 0)
                task.project = new Nortavex.WS.Entities.TitleListItem(item.projectId, item.projectName);
            if (item.projectTaskId != 0)
                task.projectTask = new Nortavex.WS.Entities.TitleListItem(item.projectTaskId, item.projectTaskName);
            if (item.privateId != 0)
                task.sensitivity = new Nortavex.WS.Entities.TitleListItem(item.privateId, item.privateName);
            if (item.responsibleId != 0)
                task.employee = new Nortavex.WS.Entities.TitleListItem(item.responsibleId, item.responsibleName);
            task.isClosed = item.isClosed;
            task.extProperties = item.extProperties;
            return task;
        }

        /// <summary>
        /// Same mapping as the task conversion, with the phone number added.
        /// </summary>
        public static TelephoneCall ConvertToMobileEntity(this Nortavex.WS.Entities.TelephoneCall item)
        {
            var telephonecall = new TelephoneCall();
            telephonecall.id = item.id;
            telephonecall.modified = item.modified;
            telephonecall.phone = item.phone;
            telephonecall.subject = item.subject;
            if (item.start != null)
                telephonecall.date = EntityConversionExtensions.ConvertToUnixTime(item.start.Value);
            if (item.reminderDue != null)
                telephonecall.notification = EntityConversionExtensions.ConvertToUnixTime(item.reminderDue.Value);
            telephonecall.remarks = item.remarks;
            if (item.address != null)
            {
                telephonecall.addressId = item.address.id;
                telephonecall.addressName = item.address.name;
                telephonecall.addressSubName = item.address.subName;
            }
            if (item.contact != null)
            {
                telephonecall.contactId = item.contact.id;
                telephonecall.contactName = item.contact.name;
            }
            if (item.project != null)
            {
                telephonecall.projectId = item.project.id;
                telephonecall.projectName = item.project.name + "  -  " + item.project.subName;
            }
            if (item.projectTask != null)
            {
                telephonecall.projectTaskId = item.projectTask.id;
                telephonecall.projectTaskName = item.projectTask.name;
            }
            if (item.sensitivity != null)
            {
                telephonecall.privateId = item.sensitivity.id;
                telephonecall.privateName = item.sensitivity.subName;
            }
            if (item.employee != null)
            {
                telephonecall.responsibleId = item.employee.id;
                telephonecall.responsibleName = item.employee.name;
            }
            telephonecall.isClosed = item.isClosed;
            telephonecall.extProperties = item.extProperties;
            return telephonecall;
        }
        public static Nortavex.WS.Entities.TelephoneCall ConvertToWSEntity(this TelephoneCall item)
        {
            var telephonecall = new Nortavex.WS.Entities.TelephoneCall();
            telephonecall.id = item.id;
            telephonecall.modified = item.modified;
            telephonecall.phone = item.phone;
            telephonecall.subject = item.subject;
            telephonecall.start = EntityConversionExtensions.ConvertFromUnixTime(item.date);
            // Any non-zero notification, negative values included, is converted here, whereas the
            // task version requires a positive value; 0 leaves reminderDue unset.
            if (item.notification != 0)
                telephonecall.reminderDue = EntityConversionExtensions.ConvertFromUnixTime(item.notification);
            telephonecall.remarks = item.remarks;
            if (item.addressId != 0)
                telephonecall.address = new Nortavex.WS.Entities.TitleListItem(item.addressId, item.addressName, item.addressSubName);
            if (item.contactId != 0)
                telephonecall.contact = new Nortavex.WS.Entities.TitleListItem(item.contactId, item.contactName);
            if (item.projectId != 0)
                telephonecall.project = new Nortavex.WS.Entities.TitleListItem(item.projectId, item.projectName);
            if (item.projectTaskId != 0)
                telephonecall.projectTask = new Nortavex.WS.Entities.TitleListItem(item.projectTaskId, item.projectTaskName);
            if (item.privateId != 0)
                telephonecall.sensitivity = new Nortavex.WS.Entities.TitleListItem(item.privateId, item.privateName);
            if (item.responsibleId != 0)
                telephonecall.employee = new Nortavex.WS.Entities.TitleListItem(item.responsibleId, item.responsibleName);
            telephonecall.isClosed = item.isClosed;
            telephonecall.extProperties = item.extProperties;
            return telephonecall;
        }

        public static Email ConvertToMobileEntity(this Nortavex.WS.Entities.Email item)
        {
            var email = new Email();
            // The field copying lives in the private CopyProperties overloads, picked by the
            // argument types, which lets the calendar email converters below reuse it.
            CopyProperties(item, email);
            return email;
        }
        public static Nortavex.WS.Entities.Email ConvertToWSEntity(this Email item)
        {
            var email = new Nortavex.WS.Entities.Email();
            CopyProperties(item, email);
            return email;
        }

        /// <summary>
        /// Fills an existing mobile email from a service email. The date goes through
        /// ConvertToUnixTime; body, recipients and sender are copied as is; and each link (address,
        /// contact, project, project task, sensitivity, team) is copied only when present.
        /// </summary>
        private static void CopyProperties(Nortavex.WS.Entities.Email item, Email email)
        {
            email.id = item.id;
            email.modified = item.modified;
            email.subject = item.subject;
            email.date = EntityConversionExtensions.ConvertToUnixTime(item.date);
            email.body = item.body;
            email.bodyChanged = item.bodyChanged;
            email.to = item.to;
            email.cc = item.cc;
            email.bcc = item.bcc;
            email.from = item.from;
            if (item.address != null)
            {
                email.addressId = item.address.id;
                email.addressName = item.address.name;
                email.addressSubName = item.address.subName;
            }
            if (item.contact != null)
            {
                email.contactId = item.contact.id;
                email.contactName = item.contact.name;
            }
            if (item.project != null)
            {
                email.projectId = item.project.id;
                email.projectName = item.project.name + "  -  " + item.project.subName;
            }
            if (item.projectTask != null)
            {
                email.projectTaskId = item.projectTask.id;
                email.projectTaskName = item.projectTask.name;
            }
            if (item.sensitivity != null)
            {
                email.privateId = item.sensitivity.id;
                email.privateName = item.sensitivity.subName;
            }
            // For emails, the extra link is the team rather than an employee, flattened to an id
            // and name.
            if (item.team != null)
            {
                email.teamId = item.team.id;
                email.teamName = item.team.name;
            }
            email.isClosed = item.isClosed;
            email.extProperties = item.extProperties;
        }
        /// <summary>
        /// Counterpart of the overload above: the date returns through ConvertFromUnixTime, so 0
        /// becomes DateTime.MinValue, and each link is rebuilt only for a non-zero id.
        /// </summary>
        private static void CopyProperties(Email item, Nortavex.WS.Entities.Email email)
        {
            email.id = item.id;
            email.modified = item.modified;
            email.subject = item.subject;
            email.date = EntityConversionExtensions.ConvertFromUnixTime(item.date);
            email.body = item.body;
            email.bodyChanged = item.bodyChanged;
            email.to = item.to;
            email.cc = item.cc;
            email.bcc = item.bcc;
            email.from = item.from;
            if (item.addressId != 0)
                email.address = new Nortavex.WS.Entities.TitleListItem(item.addressId, item.addressName, item.addressSubName);
            if (item.contactId != 0)
                email.contact = new Nortavex.WS.Entities.TitleListItem(item.contactId, item.contactName);
            if (item.projectId != 0)
                email.project = new Nortavex.WS.Entities.TitleListItem(item.projectId, item.projectName);
            if (item.projectTaskId != 0)
                email.projectTask = new Nortavex.WS.Entities.TitleListItem(item.projectTaskId, item.projectTaskName);
            if (item.privateId != 0)
                email.sensitivity = new Nortavex.WS.Entities.TitleListItem(item.privateId, item.privateName);
            if (item.teamId != 0)
                email.team = new Nortavex.WS.Entities.TitleListItem(item.teamId, item.teamName);
            email.isClosed = item.isClosed;
            email.extProperties = item.extProperties;
        }


        /// <summary>
        /// The shared email fields are filled first by CopyProperties, which takes this
        /// CalendarEmail as an Email; the calendar fields are added afterwards, with dtstart and
        /// dtend turned into Unix seconds.
        /// </summary>
        public static CalendarEmail ConvertToMobileEntity(this Nortavex.WS.Entities.CalendarEmail item)
        {
            var email = new CalendarEmail();
            CopyProperties(item, email);
            email.calendarUid = item.calendarUid;
            email.dtend = EntityConversionExtensions.ConvertToUnixTime(item.dtend);
            email.dtstart = EntityConversionExtensions.ConvertToUnixTime(item.dtstart);
            email.location = item.location;
            // Four names differ between the sides: calendarMethod, participationStatus,
            // participationRole and calendarStatus map to method, partstat, role and status.
            email.method = item.calendarMethod;
            email.organizer = item.organizer;
            email.partstat = item.participationStatus;
            email.role = item.participationRole;
            email.status = item.calendarStatus;
            email.summary = item.summary;
            return email;
        }
        /// <summary>
        /// Mirrors the method above, turning dtstart and dtend back into local DateTime values,
        /// where 0 yields DateTime.MinValue.
        /// </summary>
        public static Nortavex.WS.Entities.CalendarEmail ConvertToWSEntity(this CalendarEmail item)
        {
            var email = new Nortavex.WS.Entities.CalendarEmail();
            CopyProperties(item, email);
            email.calendarUid = item.calendarUid;
            email.dtend = EntityConversionExtensions.ConvertFromUnixTime(item.dtend);
            email.dtstart = EntityConversionExtensions.ConvertFromUnixTime(item.dtstart);
            email.location = item.location;
            email.calendarMethod = item.method;
            email.organizer = item.organizer;
            email.participationStatus = item.partstat;
            email.participationRole = item.role;
            email.calendarStatus = item.status;
            email.summary = item.summary;
            return email;
        }

        /// <summary>
        /// Email, task and telephone call title lists all collapse into the same ActivityTitleList.
        /// Each entry keeps a single timestamp in Unix seconds: the email date here, and the start
        /// for tasks and calls below.
        /// </summary>
        public static ActivityTitleList ConvertToMobileEntities(this Nortavex.WS.Entities.EmailTitleList list)
        {
            ActivityTitleList result = new ActivityTitleList();
            foreach (var item in list)
            {
                var apptObject = new ActivityTitleListItem(item.id, item.name, item.subName, 
                    EntityConversionExtensions.ConvertToUnixTime(item.date), item.modified, item.isRead);
                result.Add(apptObject);
            }
            return result;
        }
        /// <summary>
        /// Same as the email list, with the task start as the entry's timestamp.
        /// </summary>
        public static ActivityTitleList ConvertToMobileEntities(this Nortavex.WS.Entities.TaskTitleList list)
        {
            ActivityTitleList result = new ActivityTitleList();
            foreach (var item in list)
            {
                var apptObject = new ActivityTitleListItem(item.id, item.name, item.subName,
                    EntityConversionExtensions.ConvertToUnixTime(item.start), item.modified, item.isRead);
                result.Add(apptObject);
            }
            return result;
        }
        public static ActivityTitleList ConvertToMobileEntities(this Nortavex.WS.Entities.TelephoneCallTitleList list)
        {
            ActivityTitleList result = new ActivityTitleList();
            foreach (var item in list)
            {
                var apptObject = new ActivityTitleListItem(item.id, item.name, item.subName,
                    EntityConversionExtensions.ConvertToUnixTime(item.start), item.modified, item.isRead);
                result.Add(apptObject);
            }
            return result;
        }

        /// <summary>
        /// Converts a single object, copying the placeholder and salutation text unchanged.
        /// </summary>
        public static SalutationInfo ConvertToMobileEntities(this Nortavex.WS.Entities.SalutationInfo item)
        {
            return new SalutationInfo() { placeholder = item.placeholder, salutation = item.salutation };
        }

        /// <summary>
        /// Each service account becomes an EmailAccount. isTeamAccount is set to true only when a
        /// team link is present; otherwise it stays at its default, along with teamId and teamName.
        /// </summary>
        public static EmailAccounts ConvertToMobileEntities(this Nortavex.WS.Entities.EmailAccounts list)
        {
            EmailAccounts result = new EmailAccounts();
            foreach (var item in list)
            {
                EmailAccount account = new EmailAccount();
                account.email = item.email;
                account.isDefault = item.isDefault;
                if (item.team != null)
                {
                    account.isTeamAccount = true;
                    account.teamId = item.team.id;
                    account.teamName = item.team.name;
                }
                // The private fields take sensitivity.name here, where the activity converters use
                // subName.
                if (item.sensitivity != null)
                {
                    account.privateId = item.sensitivity.id;
                    account.privateName = item.sensitivity.name;
                }
                result.Add(account);
            }
            return result;
        }


    }
}

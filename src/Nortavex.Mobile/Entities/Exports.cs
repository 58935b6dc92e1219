/*
 * Declares data contracts for counts, activity lists, addresses, appointments, contacts,
 * documents, emails and team counts. Each class is a field-only record marked for the data
 * contract serializer with an empty namespace, and the list types derive from List<T> so they
 * serialize under the name items. Members without an Order are written first in alphabetical
 * order, then ordered members by rising Order, with base class members ahead of derived ones.
 * Appointment and Email expose their id and modified through IEntity, and KnownType attributes let
 * base-typed slots carry the calendar mail subtypes.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Runtime.Serialization;
using Nortavex.WS.Entities;

namespace Nortavex.Mobile.Entities
{
    // BUILD COUNTS ===================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class ActivityCounts
    {
        /// <summary>
        /// All five counters carry an Order, so they are written in declaration order, and any
        /// counter left unset serializes as 0 because the fields are plain ints.
        /// </summary>
        [DataMember(Order = 1)]
        public int appointments;

        [DataMember(Order = 2)]
        public int emails;

        [DataMember(Order = 3)]
        public int tasks;

        [DataMember(Order = 4)]
        public int telephonecalls;

        [DataMember(Order = 5)]
        public int teamemails;
    }


    // BUILD ACTIVITIES LIST ==========================================================================================

    [KnownType(typeof(CalendarMailTitleListItem))]
    [DataContract(Name = "item", Namespace = "")]
    public class ActivityTitleListItem : TitleListItem
    {
        /// <summary>
        /// The KnownType attribute on this class lets an ActivityTitleList hold
        /// CalendarMailTitleListItem entries, which are written with their calmail contract type.
        /// </summary>
        [DataMember]
        public long to;

        [DataMember]
        public long from;

        [DataMember]
        public bool isRead;

        /// <summary>
        /// The serializer writes the inherited TitleListItem members first, then the unordered
        /// from, isRead and to alphabetically, and only then isClosed and attachments by their
        /// Order.
        /// </summary>
        [DataMember(Order = 1)]
        public bool isClosed;

        /// <summary>
        /// Neither constructor sets isClosed or attachments, so they stay false and 0 unless a
        /// caller assigns them before serializing.
        /// </summary>
        [DataMember(Order = 2)]
        public int attachments;


        /// <summary>
        /// Form with no recipient: it forwards to the seven-argument constructor with to fixed at
        /// 0, so new ActivityTitleListItem(5, n, s, 7, 100, true) yields from 7, to 0 and modified
        /// 100.
        /// </summary>
        public ActivityTitleListItem(long id, string name, string subName, long from, long modified, bool isRead)
            : this(id, name, subName, from, 0, modified, isRead) { }

        /// <summary>
        /// Hands id, name, subName and modified to the TitleListItem base and keeps from, to and
        /// isRead here. The serializer does not run constructors when it reads items back, so only
        /// instances built in code pass through this path.
        /// </summary>
        public ActivityTitleListItem(long id, string name, string subName, long from, long to, long modified, bool isRead)
            : base(id, name, subName, modified)
        {
            this.to = to;
            this.from = from;
            this.isRead = isRead;
        }
    }


    /// <summary>
    /// Serialized under the collection name items, with each entry written as an
    /// ActivityTitleListItem contract.
    /// </summary>
    [CollectionDataContract(Name = "items", Namespace = "")]
    public class ActivityTitleList : List<ActivityTitleListItem> { }



    // ADDRESS ========================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class Address
    {
        /// <summary>
        /// No member of Address sets an Order, so the serializer writes them alphabetically,
        /// starting with attachmentCount, city and countryId, rather than in the order declared
        /// here.
        /// </summary>
        [DataMember]
        public long id;
        
        [DataMember]
        public string name;

        [DataMember]
        public string phone;

        [DataMember]
        public string fax;

        [DataMember]
        public string email;

        [DataMember]
        public string web;

        [DataMember]
        public string street;

        [DataMember]
        public string line1;

        [DataMember]
        public string line2;

        [DataMember]
        public string zip;

        [DataMember]
        public string city;

        [DataMember]
        public long countryId;

        [DataMember]
        public string countryName;

        [DataMember]
        public long custStatId;

        [DataMember]
        public string custStatName;

        [DataMember]
        public long suppStatId;

        [DataMember]
        public string suppStatName;

        [DataMember]
        public int attachmentCount;

        [DataMember]
        public string remarks;

        [DataMember]
        public long modified;
    }



    // APPOINTMENT ====================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class Appointment : IEntity
    {
        /// <summary>
        /// The unordered members id through modified are written alphabetically first, and showAs
        /// through employeeName follow by Order 1 to 9. A new member given a higher Order therefore
        /// leaves the earlier element sequence unchanged.
        /// </summary>
        [DataMember]
        public long id;

        [DataMember]
        public string subject;

        [DataMember]
        public string place;

        [DataMember]
        public long from;

        [DataMember]
        public long to;

        [DataMember]
        public bool reoccurrance;

        [DataMember]
        public long notification;

        [DataMember]
        public string remarks;

        [DataMember]
        public long addressId;

        [DataMember]
        public string addressName;

        [DataMember]
        public string addressSubName;

        [DataMember]
        public long contactId;

        [DataMember]
        public string contactName;

        [DataMember]
        public long projectId;

        [DataMember]
        public string projectName;

        [DataMember]
        public int attachmentCount;

        [DataMember]
        public long privateId;

        [DataMember]
        public string privateName;

        [DataMember]
        public bool isInvitation;

        [DataMember]
        public bool isClosed;

        [DataMember]
        public long modified;

        [DataMember(Order = 1)]
        public AppointmentShowAsType showAs;

        [DataMember(Order = 2)]
        public long preprocessing;

        [DataMember(Order = 3)]
        public long postprocessing;

        [DataMember(Order = 4)]
        public bool isAllDay;

        /// <summary>
        /// extProperties is a reference member, and when it is left null it is still written as a
        /// nil element, because EmitDefaultValue is not turned off.
        /// </summary>
        [DataMember(Order = 5)]
        public ExtendedProperties extProperties;

        [DataMember(Order = 6)]
        public long projectTaskId;

        [DataMember(Order = 7)]
        public string projectTaskName;

        [DataMember(Order = 8)]
        public long employeeId;

        [DataMember(Order = 9)]
        public string employeeName;

        /// <summary>
        /// Explicit IEntity implementation: PrimeId and PrimeModified are reachable only through an
        /// IEntity reference and return id and modified, so code holding an IEntity reads them
        /// without knowing the concrete type.
        /// </summary>
        long IEntity.PrimeId
        { get { return this.id; } }

        long IEntity.PrimeModified
        { get { return this.modified; } }
    }



    // APPOINTMENT ACTIVITY LIST ======================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class AppointmentTitleListItem : ActivityTitleListItem
    {
        /// <summary>
        /// These Order values count within this class only. Every ActivityTitleListItem member,
        /// including its isClosed and attachments, is written first, and then preprocessing through
        /// isAllDay follow by Order 1 to 10.
        /// </summary>
        [DataMember(Order = 1)]
        public long preprocessing;

        [DataMember(Order = 2)]
        public long postprocessing;

        [DataMember(Order = 3)]
        public AppointmentShowAsType showAs;

        [DataMember(Order = 4)]
        public long privateId;

        [DataMember(Order = 5)]
        public string privateName;

        [DataMember(Order = 6)]
        public long notification;

        [DataMember(Order = 7)]
        public string place;

        [DataMember(Order = 8)]
        public long addressId;

        [DataMember(Order = 9)]
        public string addressName;

        [DataMember(Order = 10)]
        public bool isAllDay;


        /// <summary>
        /// Takes the same arguments as the seven-argument base constructor and then sets showAs to
        /// Busy, while every other appointment field keeps its default of 0, null or false. A
        /// deserialized item does not get this Busy default, because the serializer skips
        /// constructors, and a missing showAs element leaves the enum's zero value.
        /// </summary>
        public AppointmentTitleListItem(long id, string name, string subName, long from, long to, long modified, bool isRead)
            : base(id, name, subName, from, to, modified, isRead)
        {
            showAs = AppointmentShowAsType.Busy;
        }
    }


    /// <summary>
    /// Holds AppointmentTitleListItem entries directly and serializes under the collection name
    /// items, the same name the other lists use.
    /// </summary>
    [CollectionDataContract(Name = "items", Namespace = "")]
    public class AppointmentTitleList : List<AppointmentTitleListItem> { }


    // CALENDAR EMAIL =================================================================================================

    [DataContract(Name = "calmail", Namespace = "")]
    public class CalendarEmail : Email
    {
        /// <summary>
        /// As a subclass of Email, all Email members are written first, then these ten unordered
        /// members alphabetically from calendarUid to summary, under the contract name calmail.
        /// </summary>
        [DataMember]
        public CalendarEmailMethod method;

        [DataMember]
        public CalendarEmailParticipcationStatus partstat;

        [DataMember]
        public CalendarEmailParticipcationRole role;

        [DataMember]
        public CalendarEmailStatus status;

        [DataMember]
        public string location;

        [DataMember]
        public string organizer;

        [DataMember]
        public string summary;

        [DataMember]
        public string calendarUid;

        [DataMember]
        public long dtstart;

        [DataMember]
        public long dtend;
    }


    /// <summary>
    /// Adds no members of its own. Its distinct calmail contract, registered by the KnownType on
    /// ActivityTitleListItem, is what marks an ActivityTitleList entry as calendar mail when it is
    /// serialized.
    /// </summary>
    [DataContract(Name = "calmail", Namespace = "")]
    public class CalendarMailTitleListItem : ActivityTitleListItem
    {
        /// <summary>
        /// Like the six-argument form of the base class, this constructor fixes to at 0.
        /// </summary>
        public CalendarMailTitleListItem(long id, string name, string subName, long from, long modified, bool isRead)
            : base(id, name, subName, from, 0, modified, isRead) { }

        public CalendarMailTitleListItem(long id, string name, string subName, long from, long to, long modified, bool isRead)
            : base(id, name, subName, from, to, modified, isRead) { }
    }


    // CONTACT =================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class Contact
    {
        /// <summary>
        /// The unordered members id through modified are written alphabetically first, then title,
        /// salutation, birthday, web, department, jobFunction and pictureId by their Order.
        /// </summary>
        [DataMember]
        public long id;

        [DataMember]
        public string firstName;

        [DataMember]
        public string lastName;

        [DataMember]
        public long addressId;

        [DataMember]
        public string addressName;

        [DataMember]
        public string addressSubName;

        [DataMember]
        public string phone;

        [DataMember]
        public string mobilePhone;

        [DataMember]
        public string addressPhone;

        [DataMember]
        public string fax;

        [DataMember]
        public string email;

        [DataMember]
        public string street;

        [DataMember]
        public string zip;

        [DataMember]
        public string city;

        [DataMember]
        public string countryName;

        [DataMember]
        public long countryId;

        [DataMember]
        public string remarks;

        [DataMember]
        public int attachmentCount;

        [DataMember]
        public long modified;

        [DataMember(Order = 1)]
        public string title;

        [DataMember(Order = 2)]
        public string salutation;

        /// <summary>
        /// birthday is nullable, so a contact without one serializes it as a nil element instead of
        /// a default date.
        /// </summary>
        [DataMember(Order = 3)]
        public System.Nullable<DateTime> birthday;

        [DataMember(Order = 4)]
        public string web;

        [DataMember(Order = 5)]
        public string department;

        [DataMember(Order = 6)]
        public string jobFunction;

        [DataMember(Order = 7)]
        public long pictureId;
    }


    // DOCUMENT INFO ==================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class DocumentInfo
    {
        /// <summary>
        /// Every member has a distinct Order from 1 to 15, so element order matches declaration
        /// order. Adding a member means choosing an Order that keeps the existing positions.
        /// </summary>
        [DataMember(Order = 1)]
        public long id;

        [DataMember(Order = 2)]
        public long modified;

        [DataMember(Order = 3)]
        public string name;

        [DataMember(Order = 4)]
        public string subject;

        [DataMember(Order = 5)]
        public long size;

        [DataMember(Order = 6)]
        public string version;

        [DataMember(Order = 7)]
        public long ownerEmployeeId;

        [DataMember(Order = 8)]
        public string ownerEmployeeName;

        [DataMember(Order = 9)]
        public long createrEmployeeId;

        [DataMember(Order = 10)]
        public string createrEmployeeName;

        [DataMember(Order = 11)]
        public long documentCreated;

        [DataMember(Order = 12)]
        public long modifierEmployeeId;

        [DataMember(Order = 13)]
        public string modifierEmployeeName;

        [DataMember(Order = 14)]
        public long documentModified;

        [DataMember(Order = 15)]
        public bool isFavorite;
    }


    // EMAIL ==========================================================================================================

    [KnownType(typeof(CalendarEmail))]
    [DataContract(Name = "item", Namespace = "")]
    public class Email : IEntity
    {
        /// <summary>
        /// The KnownType attribute lets an Email-typed member or result carry a CalendarEmail,
        /// which is then written with its calmail contract and its extra calendar members.
        /// </summary>
        [DataMember]
        public long id;

        [DataMember]
        public string from;

        [DataMember]
        public string to;

        [DataMember]
        public string cc;

        [DataMember]
        public string bcc;

        [DataMember]
        public string subject;

        [DataMember]
        public long date;

        [DataMember]
        public string body;

        /// <summary>
        /// attachments and attachmentCount are separate members, and nothing in this class derives
        /// one from the other, so a sender sets each itself.
        /// </summary>
        [DataMember]
        public TitleList attachments;

        [DataMember]
        public long addressId;

        [DataMember]
        public string addressName;

        [DataMember]
        public string addressSubName;

        [DataMember]
        public long contactId;

        [DataMember]
        public string contactName;

        [DataMember]
        public long projectId;

        [DataMember]
        public string projectName;

        [DataMember]
        public int attachmentCount;

        [DataMember]
        public long privateId;

        [DataMember]
        public string privateName;

        [DataMember]
        public bool isClosed;

        [DataMember]
        public long modified;

        /// <summary>
        /// The ordered members teamId through projectTaskName come after all the unordered ones
        /// above, and a CalendarEmail writes its own members only after these.
        /// </summary>
        [DataMember(Order = 1)]
        public long teamId;

        [DataMember(Order = 2)]
        public string teamName;

        [DataMember(Order = 3)]
        public bool bodyChanged;

        [DataMember(Order = 4)]
        public ExtendedProperties extProperties;

        [DataMember(Order = 5)]
        public long projectTaskId;

        [DataMember(Order = 6)]
        public string projectTaskName;

        /// <summary>
        /// Uses the same explicit IEntity mapping as Appointment, with PrimeId returning id and
        /// PrimeModified returning modified, and CalendarEmail inherits it unchanged.
        /// </summary>
        long IEntity.PrimeId
        { get { return this.id; } }

        long IEntity.PrimeModified
        { get { return this.modified; } }
    }


    // SALUTATION INFO ================================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class SalutationInfo
    {
        /// <summary>
        /// A pair written as placeholder and then salutation, an order fixed by Order 1 and 2.
        /// </summary>
        [DataMember(Order = 1)]
        public string placeholder;

        [DataMember(Order = 2)]
        public string salutation;
    }


    // TEAM ACTIVITIES COUNT ==========================================================================================

    [DataContract(Name = "item", Namespace = "")]
    public class TeamActivitiesCount
    {
        /// <summary>
        /// Each entry pairs a team id and name with a folder name and a count, and Order 1 to 4
        /// keeps them in declaration order.
        /// </summary>
        [DataMember(Order = 1)]
        public long teamId;

        [DataMember(Order = 2)]
        public string teamName;

        [DataMember(Order = 3)]
        public string folder;

        [DataMember(Order = 4)]
        public int count;
    }

    /// <summary>
    /// A list of these entries, serialized under the collection name items.
    /// </summary>
    [CollectionDataContract(Name = "items", Namespace = "")]
    public class TeamActivitiesCountList : List<TeamActivitiesCount> { }
}

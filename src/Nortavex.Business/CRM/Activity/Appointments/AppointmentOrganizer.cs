/*
 * Immutable organizer name and email with an optional item id. The two-argument constructor uses
 * ItemUniqueId.Empty for organizers not linked to an item, and the attributed constructor is the
 * one Json.NET uses to deserialize.
 */
using Newtonsoft.Json;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
public class AppointmentOrganizer
{
    public AppointmentOrganizer(string name, string email) : this(name, email, ItemUniqueId.Empty)
    {
    }

    [JsonConstructor]
    public AppointmentOrganizer(string name, string email, ItemUniqueId uniqueId)
    {
        Name = name;
        Email = email;
        UniqueId = uniqueId;
    }

    public ItemUniqueId UniqueId { get; }
    public string Name { get; }
    public string Email { get; }
}
}

/*
 * Immutable assignment of a resource to an appointment, holding the assignment id, the master
 * appointment id and the resource id.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
public class AppointmentResource
{
    public ItemUniqueId UniqueId { get; }

    public ItemUniqueId MasterUniqueId { get; }
    
    public ItemUniqueId ResouceUniqueId { get; }

    public AppointmentResource(ItemUniqueId uniqueId, ItemUniqueId masterUniqueId, ItemUniqueId resourceUniqueId)
    {
        UniqueId = uniqueId;
        MasterUniqueId = masterUniqueId;
        ResouceUniqueId = resourceUniqueId;
    }

    /// <summary>
    /// Equality and hashing use only the resource id. Two assignments of the same resource with
    /// different assignment or master ids therefore compare equal, and Distinct or a HashSet keeps
    /// one per resource.
    /// </summary>
    public bool Equals(AppointmentResource other)
    {
        if (other == null) return false;
        return this.ResouceUniqueId == other.ResouceUniqueId;
    }

    public override bool Equals(object obj) => Equals(obj as AppointmentResource);

    public override int GetHashCode() => ResouceUniqueId.GetHashCode();

    public override string ToString()
    {
        return $"Resource assignment {UniqueId} for [{ResouceUniqueId}], master appointment [{MasterUniqueId}]";
    }
}
}

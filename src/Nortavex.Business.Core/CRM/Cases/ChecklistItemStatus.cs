namespace Nortavex.Business.CRM.Cases
{
    /// <summary>
    /// - do not rename enum members, these values are saved in the database
    /// - do not reorder enum members, if you will it will make a mess in the database
    /// </summary>
    public enum ChecklistItemStatus
    {
        /// <summary>
        /// The later members take the values 1 to 3 by their position, so adding a member anywhere
        /// but at the end changes stored values.
        /// </summary>
        NotStarted = 0,
        Completed,
        CanNotBeCompleted,
        NotRequired
    }
}

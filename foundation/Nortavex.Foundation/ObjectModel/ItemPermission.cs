namespace Nortavex.ObjectModel
{
    /// <summary>
    /// What a user may do with the items of a security group. A role grants the five rights Read,
    /// Create, Edit, Delete and Export (each with an optional condition); the other names are the
    /// words callers check them by and stand for the same five values.
    /// </summary>
    public enum ItemPermission
    {
        Read = 1,
        Create = 2,
        Edit = 3,
        Delete = 4,
        Export = 5,

        // Seeing an item, a view, a filter group, a dashboard or a system object.
        View = Read,
        ItemView = Read,
        Readable = Read,
        QueryRead = Read,
        ReadItemPermission = Read,
        ViewFilterGroups = Read,
        Use = Read,
        Execute = Read,
        System = Read,

        // Adding an item, or writing an item not saved yet (the user's own).
        Add = Create,
        Append = Create,
        ViewCreate = Create,
        WriteMyItem = Create,

        // Changing an existing item.
        Write = Edit,
        Modify = Edit,
        WriteForAll = Edit,
        QueryWrite = Edit,

        ExecuteOrDelete = Delete,

        // Taking the items out of the application (export to Excel).
        FullControl = Export,
    }
}

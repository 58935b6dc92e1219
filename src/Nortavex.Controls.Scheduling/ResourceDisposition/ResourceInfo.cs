namespace Nortavex.Controls.ResourceDisposition
{
    /// <summary>
    /// Adds nothing to BaseEntityInfo; used as the resource type constraint.
    /// </summary>
    public class ResourceInfo : BaseEntityInfo
    {

    }
}

namespace Nortavex.Controls.ResourceDisposition
{
    /// <summary>
    /// Adds nothing to BaseEntityInfo; used as the resource type constraint.
    /// </summary>
    public partial class ResourceInfo : BaseEntityInfo
    {

    }
}

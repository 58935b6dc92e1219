/*
 * Id, Code and Name, shared by resources and appointments.
 */
namespace Nortavex.Controls.ResourceDisposition
{
    public abstract class BaseEntityInfo
    {
        public long Id { get; set; }

        public string Code { get; set; }

        public string Name { get; set; }
    }
}

/*
 * Maps one source field name to one property name.
 */
namespace Nortavex.Previews.Models
{
    public class CreateItemPropertySetterInfo
    {
        public string SourceFieldName { get; set; }

        public string PropertyName { get; set; }
    }
}

// Stand-in for Microsoft.Web.Administration.ConfigurationAttribute (no registry serves it): an
// attribute's value (null when the element does not carry it).
namespace Microsoft.Web.Administration
{
    public sealed class ConfigurationAttribute
    {
        internal ConfigurationAttribute(object value)
        {
            Value = value;
        }

        public object Value { get; }
    }
}

// Stand-in for Microsoft.Web.Administration.ApplicationPoolProcessModel (no registry serves it):
// the identity a pool runs as (processModel element; IIS's default is ApplicationPoolIdentity).
using System;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ApplicationPoolProcessModel
    {
        private readonly XElement element;

        internal ApplicationPoolProcessModel(XElement element)
        {
            this.element = element;
        }

        public ProcessModelIdentityType IdentityType
        {
            get
            {
                var value = (string)element?.Attribute("identityType");
                return string.IsNullOrEmpty(value)
                    ? ProcessModelIdentityType.ApplicationPoolIdentity
                    : (ProcessModelIdentityType)Enum.Parse(typeof(ProcessModelIdentityType), value, true);
            }
        }

        public string UserName => (string)element?.Attribute("userName");
    }
}

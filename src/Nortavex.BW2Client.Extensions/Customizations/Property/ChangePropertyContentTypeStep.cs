/*
 * Changes the content type of one business-object property by editing its property info and
 * passing it back through UpdateProperty. Unlike the grid steps, it works on the business object's
 * metadata directly and never opens an item.
 */
using System;

using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.BW2Client.Extensions.Customizations.Property
{
    public class ChangePropertyContentTypeStep : IBusinessObjectCustomizationStep
    {
        private readonly string propertyName;
        private readonly PropertyInfo.ContentType contentType;

        public ChangePropertyContentTypeStep(long businessObjectId, string propertyName, PropertyInfo.ContentType contentType)
        {
            Id = businessObjectId;
            this.propertyName = propertyName;
            this.contentType = contentType;
        }

        #region IBusinessObjectCustomizationStep implementation

        public long Id { get; }

        public void Apply(BusinessObjectBase businessObject)
        {
            // The step fetches the info, edits it and hands it back through UpdateProperty, the
            // same pattern the other property steps use.
            IUpdatablePropertyInfo tp = businessObject.GetPropertyByName(propertyName);
            tp.ContentType = contentType;
            businessObject.UpdateProperty(tp);
        }

        public bool CanApply(BusinessObjectBase businessObject)
        {
            // An auto-numbered property can only be moved to ctNormal, while a property with
            // AutoNumberType.No accepts any target type.
            return businessObject.GetPropertyByName(propertyName).AutoNumberType == PropertyInfo.AutoNumberType.No
                   || contentType == PropertyInfo.ContentType.ctNormal;
        }

        public bool IsApplied(BusinessObjectBase businessObject)
        {
            // Checks the metadata only; no item is opened to confirm the new content type takes
            // effect.
            return businessObject.GetPropertyByName(propertyName).ContentType == contentType;
        }

        public override string ToString()
        {
            // Enum.GetName returns null for a value outside the enum, which concatenates as empty
            // brackets.
            return "Change content type for [" + propertyName + "] to [" + Enum.GetName(typeof(PropertyInfo.ContentType), contentType) + "]";
        }

        #endregion
    }
}

/*
 * The same CanApply, Apply and IsApplied contract, taking a BusinessObjectBase instead of a
 * BusinessItem.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public interface IBusinessObjectCustomizationStep : ICustomizationStep
    {
        bool CanApply(BusinessObjectBase businessObject);

        void Apply(BusinessObjectBase businessObject);

        bool IsApplied(BusinessObjectBase businessObject);
    }
}

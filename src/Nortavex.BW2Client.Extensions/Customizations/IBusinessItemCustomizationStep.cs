/*
 * Contract for a customization step on a BusinessItem: CanApply tests it, Apply performs it and
 * IsApplied reports whether it is in effect.
 */
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.BW2Client.Extensions.Customizations
{
    public interface IBusinessItemCustomizationStep : ICustomizationStep
    {
        bool CanApply(BusinessItem businessObject);

        void Apply(BusinessItem businessObject);

        bool IsApplied(BusinessItem businessObject);
    }
}

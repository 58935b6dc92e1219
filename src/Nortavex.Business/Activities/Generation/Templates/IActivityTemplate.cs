/*
 * A template set up from a template id that exposes the guid of what it generated.
 */
namespace Nortavex.Business.Activities.Generation.Templates
{
    public interface IActivityTemplate
    {
        string GeneratedBusinessObjectGuid { get; }

        void Init(long templateId);
    }
}

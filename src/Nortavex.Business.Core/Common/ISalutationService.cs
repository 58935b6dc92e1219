/*
 * Declares getting a salutation by id or unique id for a type, a language number and a personnel
 * choice, or building one from source data. SalutationType numbers Letter as 1 and Email as 2.
 */
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public interface ISalutationService
    {
        string TryGetSalutation(long id, SalutationType type, bool getPersonnel, int languageNumber);
        string TryGetSalutation(ItemUniqueId uniqueId, SalutationType type, bool getPersonnel, int languageNumber);

        string TryBuildSalutation(ItemUniqueId uniqueId, SalutationSourceData source, SalutationType type,
            int languageNumber);
    }

    public enum SalutationType
    {
        Letter = 1,
        Email = 2
    }
}

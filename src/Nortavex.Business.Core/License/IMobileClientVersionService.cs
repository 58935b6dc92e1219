/*
 * Maps application codes to role ids and module numbers and module numbers to families, splits
 * code strings, and lists modules and families.
 */
using System.Collections.Generic;

namespace Nortavex.Business.License
{
    public interface IMobileClientVersionService
    {
        MobileClientFamily GetFamily(int moduleNumber);
        long GetRoleId(string applicationCode);
        int GetModuleNumber(string applicationCode);
        string[] SplitApplicationCodes(string codes);
        IEnumerable<int> GetMobileModuleNumbers();
        IEnumerable<MobileClientFamily> GetFamilies();
    }
}

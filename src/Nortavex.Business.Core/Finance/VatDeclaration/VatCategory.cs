namespace Nortavex.Business.Finance.VatDeclaration
{
    /// <summary>
    /// Mirrors the CHE and ADM codes of uidOrganisationIdCategorieType.
    /// </summary>
    public enum VatCategory
    {
        //Companies with VAT liability in Switzerland
        Che,
        //Federal Administration’s and federal institutions VAT number
        Adm
    }
}


/*
 * Holds a person's name parts together with letter and email salutations, both general and
 * personnel-specific. Salutations are chosen by type: Email uses the email variant only when it is
 * non-empty, and every other case uses the letter variant.
 */
namespace Nortavex.Business.Common
{
    public class SalutationSourceData
    {
        public SalutationSourceData()
        {
            
        }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string MiddleName { get; set; }
        public string Title { get; set; }
        public string Salutation { get; set; }
        public string EmailSalutation { get; set; }
        public string LetterSalutation { get; set; }
        public string PersonnelEmailSalutation { get; set; }
        public string PersonnelLetterSalutation { get; set; }


        public bool HasPersonnelSalutation(SalutationType type)
        {
            return !string.IsNullOrEmpty(GetPersonnelSalutation(type));
        }

        public string GetPersonnelSalutation(SalutationType type)
        {
            // For example, with type Email and an empty PersonnelEmailSalutation, the letter
            // salutation is returned, so Has... is true whenever either applicable value is set.
            return type == SalutationType.Email && !string.IsNullOrEmpty(this.PersonnelEmailSalutation)
                ? this.PersonnelEmailSalutation
                : this.PersonnelLetterSalutation;
        }

        public bool HasSalutation(SalutationType type)
        {
            return !string.IsNullOrEmpty(GetSalutation(type));
        }

        public string GetSalutation(SalutationType type)
        {
            return type == SalutationType.Email && !string.IsNullOrEmpty(this.EmailSalutation)
                ? this.EmailSalutation
                : this.LetterSalutation;
        }
    }
}

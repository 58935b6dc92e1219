/*
 * Tag input data that also carries an email address.
 */
using Nortavex.Business.Common;

namespace Nortavex.Business.CRM.Activity
{
    public class EmailTagInputData : TagInputData
    {
        public string Email { get; set; }
    }
}

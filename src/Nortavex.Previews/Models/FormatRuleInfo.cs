/*
 * Field formatting rule with a predefined name, an expression and a row-wide flag.
 */
namespace Nortavex.Previews.Models
{
    public class FormatRuleInfo
    {
        public string FieldName { get; set; }

        public bool ApplyToRow { get; set; }

        public string PredefinedName { get; set; }

        public string Expression { get; set; }
    }
}

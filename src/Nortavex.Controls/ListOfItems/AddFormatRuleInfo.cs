/*
 * Describes one format rule: the field it tests, whether it applies to the whole row, a predefined
 * name and an expression.
 */
namespace Nortavex.Controls.ListOfItems
{

  public class AddFormatRuleInfo
  {

    public string FieldName { get; set; }

    public bool ApplyToRow { get; set; }

    public string PredefinedName { get; set; }

    public string Expression { get; set; }

  }

}

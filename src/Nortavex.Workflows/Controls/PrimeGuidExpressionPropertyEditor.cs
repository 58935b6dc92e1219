using System.Activities.Presentation.PropertyEditing;

namespace Nortavex.Workflows.Controls
{
    /// <summary>
    /// Base of the designer editors with which a workflow property picks an item by its GUID: a
    /// subclass names the object that is browsed and narrows the items offered with SQL.
    /// </summary>
    public abstract class PrimeGuidExpressionPropertyEditor : DialogPropertyValueEditor
    {
        /// <summary>
        /// The workflow definition being edited; 0 until a designer host sets it (Mono has none).
        /// </summary>
        protected long m_WorkflowDefinition_ID;

        protected abstract string BrowseGuid { get; }

        /// <summary>
        /// Empty: every item of the browsed object is offered.
        /// </summary>
        protected virtual string ValidationRuleSQL => "";
    }
}

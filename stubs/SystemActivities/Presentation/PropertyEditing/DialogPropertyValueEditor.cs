// Stand-in for System.Activities.Presentation (no registry serves it): the kind of property editor
// that the workflow designer's property grid opens as a dialog. Activities name it in their
// [Editor] attributes. That property grid belongs to the WPF designer, which Mono lacks, so
// nothing opens these editors here.
namespace System.Activities.Presentation.PropertyEditing
{
	public class DialogPropertyValueEditor
	{
	}
}

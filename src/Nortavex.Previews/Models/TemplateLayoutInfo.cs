/*
 * Wraps one view type description of any ViewTypeBaseInfo subclass.
 */
namespace Nortavex.Previews.Models
{
    public class TemplateLayoutInfo
    {
        public ViewTypeBaseInfo ViewType { get; set; }
    }
}

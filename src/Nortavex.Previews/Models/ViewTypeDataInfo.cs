/*
 * View type that carries a query as any SQLBaseInfo subclass.
 */
namespace Nortavex.Previews.Models
{
    public class ViewTypeDataInfo : ViewTypeBaseInfo
    {
        public SQLBaseInfo SQL { get; set; }
    }
}

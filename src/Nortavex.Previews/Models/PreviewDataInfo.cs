/*
 * Named SQL text, collected in ViewTypeDataLinksInfo.PreviewDatas.
 */
namespace Nortavex.Previews.Models
{
    public class PreviewDataInfo
    {
        public string Name { get; set; }

        public string SQL { get; set; }
    }
}

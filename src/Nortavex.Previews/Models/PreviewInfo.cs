/*
 * Configured preview with a name, caption key, image, optional security group GUID and view type;
 * it is passed to IPreviewer.Init.
 */
using System;

namespace Nortavex.Previews.Models
{
    public class PreviewInfo
    {
        public string Name { get; set; }

        public string CaptionKey { get; set; }

        public string ImageName { get; set; }

        public Guid? SecurityGroupGuid { get; set; }

        public ViewTypeBaseInfo ViewType { get; set; }
    }
}

// Stand-in for DevExpress.Utils.ContextItem and SimpleContextButton (no registry serves
// DevExpress): a button shown over an element (a Kanban group header); a click is reported by
// the element's owner with the button.
using System;
using System.Collections.ObjectModel;
using System.Drawing;

namespace DevExpress.Utils
{
    public class ContextItem
    {
        public Guid Id { get; set; } = Guid.NewGuid();

        public string Name { get; set; }

        public string Caption { get; set; }

        public ContextItemVisibility Visibility { get; set; }

        public DefaultBoolean AllowGlyphSkinning { get; set; }

        public DefaultBoolean AllowHtmlText { get; set; }

        public ContextItemAlignmentOptions AlignmentOptions { get; } = new ContextItemAlignmentOptions();

        public AppearanceObject AppearanceNormal { get; } = new AppearanceObject();
    }

    public class SimpleContextButton : ContextItem
    {
    }

    public class ContextItemAlignmentOptions
    {
        public ContextItemPanel Panel { get; set; }

        public ContextItemPosition Position { get; set; }
    }

    public class ContextItemCollection : Collection<ContextItem>
    {
    }

    public class ContextItemCollectionOptions
    {
        public bool AllowGlyphSkinning { get; set; }

        public bool AllowHtmlText { get; set; }
    }
}

// Stand-in for DevExpress.XtraLayout.LayoutControl (no registry serves DevExpress): a WinForms
// Panel whose Root group fills it and arranges the layout's items (see LayoutControlGroup).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using DevExpress.LookAndFeel;
using System.Windows.Forms;
using Padding = System.Windows.Forms.Padding;
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout
{
    /// <summary>
    /// Docks the Root group's panel to fill this Panel. Each AddItem or AddGroup call with a base
    /// item goes to that item's group, or to Root when the base item is null or in no group.
    /// BeginInit and BeginUpdate only suspend WinForms layout until the matching end call resumes
    /// it.
    /// </summary>
    public class LayoutControl : Panel, ISupportInitialize
    {
        private LayoutControlGroup root;

        public LayoutControl()
        {
            Root = new LayoutControlGroup { GroupBordersVisible = false, TextVisible = false };
            Padding = new Padding(4);
        }

        public event ItemCustomDrawEventHandler CustomDraw;

        public event LayoutGroupEventHandler GroupExpandChanged;

        /// <summary>The group that fills the control and holds the layout's items.</summary>
        public LayoutControlGroup Root
        {
            get => root;
            set
            {
                if (root != null)
                {
                    Controls.Remove(root.Host);
                }

                root = value;
                root.Host.Dock = DockStyle.Fill;
                Controls.Add(root.Host);
            }
        }

        /// <summary>Every item of the layout, groups included (the root group too).</summary>
        public IList<BaseLayoutItem> Items
        {
            get
            {
                var all = new List<BaseLayoutItem>();
                void Collect(BaseLayoutItem item)
                {
                    all.Add(item);
                    if (item is LayoutControlGroup group)
                    {
                        foreach (var child in group.Items)
                        {
                            Collect(child);
                        }
                    }
                    else if (item is TabbedControlGroup tabbed)
                    {
                        foreach (var page in tabbed.TabPages)
                        {
                            Collect(page);
                        }
                    }
                }

                Collect(root);
                return all;
            }
        }

        /// <summary>The size the root group's items need, so that an auto-sized layout and its form hold them.</summary>
        public override System.Drawing.Size GetPreferredSize(System.Drawing.Size proposedSize)
        {
            return new System.Drawing.Size(root.PreferredWidth, root.PreferredHeight) + Padding.Size;
        }

        /// <summary>
        /// Only stored here; DevExpress uses it to allow the runtime customization menu and form.
        /// </summary>
        public bool AllowCustomization { get; set; } = true;

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public LayoutAppearanceCollection Appearance { get; } = new LayoutAppearanceCollection();

        public OptionsView OptionsView { get; } = new OptionsView();

        public OptionsCustomizationForm OptionsCustomizationForm { get; } = new OptionsCustomizationForm();

        public OptionsFocus OptionsFocus { get; } = new OptionsFocus();

        public LayoutControlItem AddItem()
        {
            return Root.AddItem();
        }

        public LayoutControlItem AddItem(string text)
        {
            return Root.AddItem(text);
        }

        public LayoutControlItem AddItem(string text, Control control)
        {
            return Root.AddItem(text, control);
        }

        /// <summary>Adds an item next to <paramref name="baseItem"/>, in the group that holds it.</summary>
        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddItem(text, control, baseItem, insertType);
        }

        public LayoutControlItem AddItem(string text, Control control, BaseLayoutItem baseItem)
        {
            return (baseItem?.Parent ?? Root).AddItem(text, control, baseItem);
        }

        public BaseLayoutItem AddItem(BaseLayoutItem newItem, BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddItem(newItem, baseItem, insertType);
        }

        public LayoutControlItem AddItem(LayoutControlItem newItem, BaseLayoutItem baseItem)
        {
            return AddItem(newItem, baseItem, InsertType.Bottom);
        }

        public LayoutControlItem AddItem(LayoutControlItem newItem, BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddItem(newItem, baseItem, insertType);
        }

        public LayoutControlGroup AddGroup()
        {
            return Root.AddGroup();
        }

        public LayoutControlGroup AddGroup(string text, BaseLayoutItem baseItem)
        {
            return (baseItem?.Parent ?? Root).AddGroup(text, baseItem);
        }

        public LayoutControlGroup AddGroup(string text)
        {
            return Root.AddGroup(text);
        }

        /// <summary>Adds a group next to <paramref name="baseItem"/>, in the group that holds it.</summary>
        public LayoutControlGroup AddGroup(BaseLayoutItem baseItem, InsertType insertType)
        {
            return (baseItem?.Parent ?? Root).AddGroup(baseItem, insertType);
        }

        public TabbedControlGroup AddTabbedGroup()
        {
            var tabbed = new TabbedControlGroup();
            root.Insert(tabbed, null, InsertType.Bottom);
            return tabbed;
        }

        public void BeginUpdate()
        {
            SuspendLayout();
        }

        public void EndUpdate()
        {
            ResumeLayout(true);
        }

        /// <summary>Writes the items' captions and visibility as XML.</summary>
        public void SaveLayoutToStream(Stream stream)
        {
            new XElement("LayoutControl", Items.Where(i => !string.IsNullOrEmpty(i.Name)).Select(i => new XElement("Item",
                new XAttribute("Name", i.Name),
                new XAttribute("Text", i.Text ?? string.Empty),
                new XAttribute("Visibility", i.Visibility)))).Save(stream);
        }

        /// <summary>Reads a layout written by SaveLayoutToStream; items it does not name stay as they are.</summary>
        public void RestoreLayoutFromStream(Stream stream)
        {
            var xml = XElement.Load(stream);
            if (xml.Name != "LayoutControl")
            {
                throw new InvalidDataException("Not a layout.");
            }

            var byName = Items.Where(i => !string.IsNullOrEmpty(i.Name)).GroupBy(i => i.Name).ToDictionary(g => g.Key, g => g.First());
            // Only Visibility is read back: Text, though written by SaveLayoutToStream, is
            // ignored, and no positions or sizes are saved at all, unlike the DevExpress layout
            // XML. When several items share a name, the first one in Items order gets the value.
            foreach (var element in xml.Elements("Item"))
            {
                if (byName.TryGetValue((string)element.Attribute("Name"), out var item))
                {
                    item.Visibility = (LayoutVisibility)Enum.Parse(typeof(LayoutVisibility), (string)element.Attribute("Visibility"));
                }
            }
        }

        internal void RaiseCustomDraw(ItemCustomDrawEventArgs e)
        {
            CustomDraw?.Invoke(this, e);
            (e.Item as TabbedControlGroup)?.RaiseCustomDraw(e);
        }

        internal void RaiseGroupExpandChanged(LayoutControlGroup group)
        {
            GroupExpandChanged?.Invoke(this, new LayoutGroupEventArgs(group));
        }

        public void BeginInit()
        {
            SuspendLayout();
        }

        public void EndInit()
        {
            ResumeLayout(true);
        }
    }
}

// Stand-in for DevExpress.Skins (no registry serves DevExpress): skins as named sets of elements
// with colours and image margins. The stand-in controls paint as their WinForms bases do, so a
// skin keeps what its callers set for them to read back.
using System;
using System.Collections.Generic;
using System.Drawing;
using DevExpress.LookAndFeel;

namespace DevExpress.Skins
{
    public enum SkinProductId
    {
        Common,
        Ribbon,
    }

    public class SkinManager
    {
        private readonly Dictionary<string, Skin> skins = new Dictionary<string, Skin>(StringComparer.OrdinalIgnoreCase);

        public static SkinManager Default { get; } = new SkinManager();

        /// <summary>The product's skin of that name, made on first use.</summary>
        public Skin GetSkin(SkinProductId product, string skinName)
        {
            var key = product + "/" + (skinName ?? string.Empty);
            if (!skins.TryGetValue(key, out var skin))
            {
                skin = new Skin(skinName);
                skins[key] = skin;
            }

            return skin;
        }
    }

    public class Skin
    {
        private readonly Dictionary<string, SkinElement> elements = new Dictionary<string, SkinElement>(StringComparer.OrdinalIgnoreCase);

        public Skin(string name)
        {
            Name = name;
        }

        public string Name { get; }

        /// <summary>The element of that name, made on first use.</summary>
        public SkinElement this[string elementName]
        {
            get
            {
                if (!elements.TryGetValue(elementName, out var element))
                {
                    element = new SkinElement(elementName);
                    elements[elementName] = element;
                }

                return element;
            }
        }
    }

    public class SkinElement
    {
        public SkinElement(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public SkinColor Color { get; } = new SkinColor();

        public SkinImage Image { get; } = new SkinImage();
    }

    public class SkinColor
    {
        public Color BackColor { get; set; }

        public Color SolidImageCenterColor { get; set; }
    }

    public class SkinImage
    {
        public SkinPaddingEdges SizingMargins { get; } = new SkinPaddingEdges();
    }

    public class SkinPaddingEdges
    {
        public int Bottom { get; set; }
    }

    /// <summary>The element names of the ribbon skin.</summary>
    public static class RibbonSkins
    {
        public const string SkinStatusBarBackground = "StatusBarBackground";
        public const string SkinStatusBarFormBackground = "StatusBarFormBackground";
        public const string SkinButton = "Button";

        public static Skin GetSkin(ISkinProvider provider)
        {
            return SkinManager.Default.GetSkin(SkinProductId.Ribbon, provider?.SkinName);
        }
    }
}

/*
 * Defines the hyperlink model and shows a hyperlink dialog business item to create or edit a link.
 * The request supplies the text, whether the text is editable and the anchors to offer. After OK,
 * the dialog's Runtime_HyperlinkType value selects one of four factories, which turn the Runtime_
 * properties into a HyperlinkInfo. Its LinkValue subclass tells URL, e-mail, anchor and file links
 * apart. ChangeHyperlink first writes an existing HyperlinkInfo back into the dialog, reversing
 * what the factories do.
 */
using System;
using System.Collections.Generic;

using Nortavex.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.BW2Client.Extensions
{
    public class SelectHyperlinkRequest
    {
        public string Text { get; set; }

        public bool IsTextReadOnly { get; set; }

        public IDictionary<string, string> Anchors { get; set; }
    }

    public class HyperlinkInfo
    {
        public HyperlinkValue LinkValue { get; set; }

        public string Text { get; set; }

        public string Tooltip { get; set; }
    }

    public abstract class HyperlinkValue
    {
        public string Value { get; set; }
    }

    public class UrlHyperlinkValue : HyperlinkValue
    {
        public bool IsNewWindow { get; set; }
    }

    public class EmailHyperlinkValue : HyperlinkValue
    {
    }

    public class AnchorHyperlinkValue : HyperlinkValue
    {
    }

    public class FileHyperlinkValue : HyperlinkValue
    {
    }

    internal class HyperlinkInteractive : Interactive, IHyperlinkInteractive
    {
        private const string dialogItemGuid = "84babef4-8085-46a1-b434-f97e3464aa96";
        /// <summary>
        /// Maps the integer in Runtime_HyperlinkType to the factory for that kind of link; any
        /// other value yields no result.
        /// </summary>
        private readonly IDictionary<int, Func<BusinessItem, HyperlinkInfo>> hyperlinksFactories;

        /// <summary>
        /// These numbers must match the values the dialog stores in Runtime_HyperlinkType, both
        /// when read back and when written by ChangeHyperlink.
        /// </summary>
        const int UrlHyperlinkType = 0;
        const int EmailHyperlinkType = 1;
        const int AnchorHyperlinkType = 2;
        const int FileHyperlinkType = 3;

        public HyperlinkInteractive(Portal portal)
            : base(portal)
        {
            this.hyperlinksFactories = new Dictionary<int, Func<BusinessItem, HyperlinkInfo>>
            {
                { UrlHyperlinkType, CreateUrlHyperlink },
                { EmailHyperlinkType, CreateEmailHyperlink },
                { AnchorHyperlinkType, CreateAnchorHyperlink },
                { FileHyperlinkType, CreateFileHyperlink },
            };
        }

        /// <summary>
        /// Returns null when not interactive, when the dialog is cancelled or when the chosen type
        /// has no factory; otherwise returns a new HyperlinkInfo built from the dialog.
        /// </summary>
        public HyperlinkInfo SelectHyperlink(SelectHyperlinkRequest request)
        {
            HyperlinkInfo result = null;

            if (!IsInteractive)
            {
                return result;
            }

            var businessItem = Item.CreateItem(dialogItemGuid, false);

            try
            {
                businessItem.Properties["Runtime_Text"].Value = request.Text;

                if (request.IsTextReadOnly)
                {
                    businessItem.Properties["Runtime_Text"].ReadOnly = true;
                }

                var anchors = new ListItems(true);

                if (!request.Anchors.IsEmpty())
                {
                    foreach (var anchor in request.Anchors)
                    {
                        anchors.Add(new ListItem(anchor.Key, anchor.Value, anchors));
                    }
                }

                businessItem.Properties["Runtime_ExistingAnchors"].ListItems = anchors;

                // The first anchor's caption is preselected; with no anchors the field gets no
                // value.
                if (anchors.Count > 0)
                {
                    businessItem.Properties["Runtime_ExistingAnchors"].Value = anchors[0].CurrentCaption;
                }

                if (businessItem.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                {
                    return result;
                }

                var hyperlinkType = businessItem.Properties["Runtime_HyperlinkType"].ValueAsInt32;

                if (!this.hyperlinksFactories.TryGetValue(hyperlinkType, out var factory))
                {
                    return result;
                }

                // The result is assigned inside try and returned after finally, so the item is
                // already closed when the caller receives it.
                result = factory(businessItem);
            }
            finally
            {
                businessItem.AutoDispose = true;
                businessItem.Close();
            }

            return result;
        }

        /// <summary>
        /// Edits info in place and returns true only when the dialog ends with OK and the type is
        /// known; on false, info is unchanged. A LinkValue that is null or of another subclass
        /// throws ArgumentOutOfRangeException before the dialog opens, and the item is still
        /// closed.
        /// </summary>
        public bool ChangeHyperlink(SelectHyperlinkRequest request, HyperlinkInfo info)
        {
            if (!IsInteractive)
            {
                return false;
            }

            var businessItem = Item.CreateItem(dialogItemGuid, false);

            try
            {
                businessItem.Properties["Runtime_Text"].Value = request.Text;

                if (request.IsTextReadOnly)
                {
                    businessItem.Properties["Runtime_Text"].ReadOnly = true;
                }

                var anchors = new ListItems(true);

                if (!request.Anchors.IsEmpty())
                {
                    foreach (var anchor in request.Anchors)
                    {
                        anchors.Add(new ListItem(anchor.Key, anchor.Value, anchors));
                    }
                }

                businessItem.Properties["Runtime_ExistingAnchors"].ListItems = anchors;

                if (anchors.Count > 0)
                {
                    businessItem.Properties["Runtime_ExistingAnchors"].Value = anchors[0].CurrentCaption;
                }

                businessItem.Properties["Runtime_Tooltip"].Value = info.Tooltip;

                switch (info.LinkValue)
                {
                    case UrlHyperlinkValue urlLink:
                        {
                            businessItem.Properties["Runtime_HyperlinkType"].Value = UrlHyperlinkType;
                            businessItem.Properties["Runtime_Link"].Value = urlLink.Value;
                            businessItem.Properties["Runtime_OpenInNewWindow"].Value = urlLink.IsNewWindow;

                            break;
                        }

                    case EmailHyperlinkValue emailLink:
                        {
                            businessItem.Properties["Runtime_HyperlinkType"].Value = EmailHyperlinkType;
                            var link = emailLink.Value.Split(new[] {"?subject="}, StringSplitOptions.RemoveEmptyEntries);
                            businessItem.Properties["Runtime_Link"].Value = link.IsEmpty() ? null : link[0];

                            if (link.Length > 1)
                            {
                                businessItem.Properties["Runtime_Subject"].Value = link[1];
                            }

                            businessItem.Properties["Runtime_OpenInNewWindow"].Value = false;

                            break;
                        }

                    case AnchorHyperlinkValue anchorLink:
                        {
                            businessItem.Properties["Runtime_HyperlinkType"].Value = AnchorHyperlinkType;
                            // Runs after the first-anchor preselection above, so the link's own
                            // anchor overrides that default.
                            businessItem.Properties["Runtime_ExistingAnchors"].Value = anchorLink.Value;
                            businessItem.Properties["Runtime_OpenInNewWindow"].Value = false;

                            break;
                        }

                    case FileHyperlinkValue fileLink:
                        {
                            businessItem.Properties["Runtime_HyperlinkType"].Value = FileHyperlinkType;
                            businessItem.Properties["Runtime_Link"].Value = fileLink.Value;
                            businessItem.Properties["Runtime_OpenInNewWindow"].Value = false;

                            break;
                        }

                    default:
                        throw new ArgumentOutOfRangeException(nameof(info.LinkValue));
                }
                

                if (businessItem.ShowDialog() != BusinessItem.BW2DialogResult.OK)
                {
                    return false;
                }

                var hyperlinkType = businessItem.Properties["Runtime_HyperlinkType"].ValueAsInt32;

                if (!this.hyperlinksFactories.TryGetValue(hyperlinkType, out var factory))
                {
                    return false;
                }

                var changed = factory(businessItem);
                // Copies the new values onto the caller's object instead of replacing it, so any
                // reference the caller holds sees the change.
                info.LinkValue = changed.LinkValue;
                info.Text = changed.Text;
                info.Tooltip = changed.Tooltip;

                return true;
            }
            finally
            {
                businessItem.AutoDispose = true;
                businessItem.Close();
            }
        }

        private HyperlinkInfo CreateUrlHyperlink(BusinessItem item)
        {
            var info = this.CreateHyperlink<UrlHyperlinkValue>(item);

            if (!Uri.TryCreate(info.LinkValue.Value, UriKind.Absolute, out var uri) || uri.Scheme.IsEmpty())
            {
                info.LinkValue.Value = "http://" + info.LinkValue.Value;
            }

            if (info.LinkValue is UrlHyperlinkValue urlValue)
            {
                urlValue.IsNewWindow = item.Properties["Runtime_OpenInNewWindow"].ValueAsBoolean;
            }

            return info;
        }

        /// <summary>
        /// Prefixes file:\\\ to a path that does not already start with file:\\, so C:\docs\a.txt
        /// becomes file:\\\C:\docs\a.txt.
        /// </summary>
        private HyperlinkInfo CreateFileHyperlink(BusinessItem item)
        {
            var info = this.CreateHyperlink<FileHyperlinkValue>(item);

            if (!info.LinkValue.Value.StartsWith("file:\\\\"))
            {
                info.LinkValue.Value = "file:\\\\\\" + info.LinkValue.Value;
            }

            return info;
        }

        private HyperlinkInfo CreateAnchorHyperlink(BusinessItem item)
        {
            var info = this.CreateHyperlink<AnchorHyperlinkValue>(item);

            return info;
        }

        private HyperlinkInfo CreateEmailHyperlink(BusinessItem item)
        {
            var info = this.CreateHyperlink<EmailHyperlinkValue>(item);

            if (!info.LinkValue.Value.StartsWith("mailto:"))
            {
                info.LinkValue.Value = "mailto:" + info.LinkValue.Value;
            }

            var subject = item.Properties["Runtime_Subject"].ValueAsString;

            if (!subject.IsEmpty())
            {
                info.LinkValue.Value = info.LinkValue.Value + "?subject=" + subject;
            }

            return info;
        }

        /// <summary>
        /// Shared by all four factories: reads text, tooltip and Runtime_Link into a new TValue,
        /// and the anchor factory returns this result unchanged.
        /// </summary>
        private HyperlinkInfo CreateHyperlink<TValue>(BusinessItem item)
            where TValue : HyperlinkValue, new()
        {
            var result = new HyperlinkInfo
            {
                Text = item.Properties["Runtime_Text"].ValueAsString,
                Tooltip = item.Properties["Runtime_Tooltip"].ValueAsString,
                LinkValue = new TValue
                {
                    Value = item.Properties["Runtime_Link"].ValueAsString
                }
            };

            if (result.Text.IsEmpty())
            {
                result.Text = result.LinkValue.Value;
            }

            return result;
        }
    }
}

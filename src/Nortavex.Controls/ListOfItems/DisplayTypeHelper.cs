/*
 * Maps display types to DevExpress repository editors. Percentage gives a solid progress bar with
 * a title, Picture gives a picture editor and HyperLink gives a hyperlink editor. Any other
 * display type gives null.
 */
using System;
using System.Collections.Generic;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace Nortavex.Controls.ListOfItems
{
  internal static class DisplayTypeHelper
  {

    /// <summary>
    /// The dictionary stores factories rather than editors, so each call builds a new editor and no
    /// single instance is shared between columns.
    /// </summary>
    private static readonly IDictionary<DisplayTypeEnum, Func<RepositoryItem>> repositoryItems = new Dictionary<DisplayTypeEnum, Func<RepositoryItem>>
    {
      {
        DisplayTypeEnum.Percentage, () => new RepositoryItemProgressBar
        {
          ProgressViewStyle = ProgressViewStyle.Solid,
          ShowTitle = true,
        }
      },
      {
        DisplayTypeEnum.Picture, () => new RepositoryItemPictureEdit
        {
          NullText = " " // Need to have single-space for when no picture is present, else the viewer will print something like "< Clear >"
        }
      },
      {
        DisplayTypeEnum.HyperLink, () => new RepositoryItemHyperLinkEdit()
      },
    };

    public static RepositoryItem GetRepositoryItem(this DisplayTypeEnum source)
    {
      // A display type with no entry returns null instead of throwing.
      if (!repositoryItems.TryGetValue(source, out var getRepositoryItem)) return null;

      return getRepositoryItem();
    }

  }

}

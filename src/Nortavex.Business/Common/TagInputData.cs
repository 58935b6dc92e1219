/*
 * A plain record for one tag: the linked item, its display text and icon, and an assignment id
 * kept in the tag's custom data.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public class TagInputData
    {
        public ItemUniqueId AssignmentUniqueId { get; set; }

        public ItemUniqueId ItemUniqueId { get; set; }

        public string Text { get; set; }

        public string IconKey { get; set; }
    }
}

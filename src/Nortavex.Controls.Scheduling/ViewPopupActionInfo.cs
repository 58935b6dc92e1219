/*
 * Options for a popup action; BeginGroup is the only one.
 */
namespace Nortavex.Controls
{
    public class ViewPopupActionInfo
    {
        public bool BeginGroup { get; set; }
    }
}

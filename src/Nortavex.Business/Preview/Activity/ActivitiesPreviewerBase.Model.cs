/*
 * Holds the link condition used to restrict which activities are listed.
 */
namespace Nortavex.Business.Preview.Activity
{
    public class ActivityLayoutInfo
    {
        public string LinkCondition { get; set; }
    }
}

/*
 * Two question filter choices, with NoAnswers at 0 and All at 1.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    public enum QuestionsWidgetFilter
    {
        NoAnswers = 0,

        All = 1
    }
}

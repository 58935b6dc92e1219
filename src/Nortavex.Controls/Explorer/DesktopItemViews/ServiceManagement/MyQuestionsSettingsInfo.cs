/*
 * Saved choice for the questions widget; new instances select All.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    [System.Serializable]
    public class MyQuestionsSettingsInfo
    {
        public QuestionsWidgetFilter SelectedQuestions { get; set; } = QuestionsWidgetFilter.All;
    }
}

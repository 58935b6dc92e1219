namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    /// <summary>
    /// The MyQuestions desktop widget as the container hands it out (see Startup).
    /// </summary>
    public interface IMyQuestionsDesktopItem : IDesktopItem<MyQuestionsViewInfo>
    {
    }
}

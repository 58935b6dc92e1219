namespace Nortavex.Controls.Calendar
{
    /// <summary>
    /// Set FilePath before calling Show.
    /// </summary>
    public interface IImportWizard
    {
        /// <summary>
        ///     The file path
        /// </summary>
        string FilePath { get; set; }

        /// <summary>
        ///     Shows the wizard.
        /// </summary>
        void Show();
    }
}

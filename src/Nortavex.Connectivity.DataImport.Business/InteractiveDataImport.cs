using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Runs an import configured by the user under a progress window: the import's progress is
    /// shown there, and the window's cancel button stops the import at its next progress report.
    /// </summary>
    public class InteractiveDataImport
    {
        private readonly BusinessItem m_Owner;
        private readonly DataImportConfig m_Config;

        public InteractiveDataImport(BusinessItem owner, DataImportConfig config)
        {
            m_Owner = owner;
            m_Config = config;
        }

        /// <summary>
        /// True when the user cancelled the import or it failed.
        /// </summary>
        public bool Cancelled { get; private set; }

        public void Execute()
        {
            DataImport import = new DataImportBuilder(m_Owner.Portal, m_Config).BuildDataImport();
            bool failed = true;

            Cancelled = m_Owner.ExecuteAsBackgroundProcess(
                new BackgroundProcessSettings { Title = m_Config.Name, IsAllowCancel = true },
                process =>
                {
                    import.OnImportProgress += (percent, message) =>
                    {
                        process.SetProgressPercent(percent);
                        process.SetProgressText(message);
                        if (process.CancellationToken.IsCancellationRequested)
                        {
                            import.Cancel();
                        }
                    };

                    import.Import();
                    failed = false;
                }) || failed;
        }
    }
}

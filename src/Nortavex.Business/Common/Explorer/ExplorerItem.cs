namespace Nortavex.Business.Common.Explorer
{
    /// <summary>
    /// The business item that hosts the main explorer. Previews placed under it lay out as in
    /// ExplorerPlus (see CustomizablePreview's layout types).
    /// </summary>
    public class ExplorerItem : OblaTec.BusinessSuite.BusinessSuiteBase
    {
    }
}

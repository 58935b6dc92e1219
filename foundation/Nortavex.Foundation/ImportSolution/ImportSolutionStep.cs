namespace Nortavex.ImportSolution
{
    /// <summary>
    /// The steps of a solution import, in the order the import runs them; a caller of the import
    /// can switch single steps off.
    /// </summary>
    public enum ImportSolutionStep
    {
        PrepareStep,
        BeforeMerge,
        AfterStreams,
        AfterRoles,
        AfterTranslations,
        AfterImages,
        AfterNumbers,
        AfterData,
        AfterFlatImportData,
        AfterAttachments,
        AfterOverlaps,
        RemoveUnusedRegistryEntries,
        AfterAfterFlatImportData,
        Refresh,
        CacheDataUpdate,
        RegenerateContentTypes,
        CacheUpdate,
        Items,
        AfterImportData,
        SubSolutions,
    }
}

Imports System.IO
Imports System.Reflection
Imports OblaTec.BusinessSuite.Catalogs
Imports OblaTec.BusinessSuite.Catalogs.Export
Imports OblaTec.BW2Browser.SystemSolution

''' <summary>
''' A catalog printed from the current element (CatalogElement's print action passes FromCurrent):
''' the print export, after its wizard, reads the catalog structure and prints the current element,
''' as its progress shows (PrintExport.OnPrintCatalog).
''' </summary>
Public Class CatalogExportTests

    <Fact>
    Public Sub PrintingFromTheCurrentElementPrintsIt()
        LoggedInPortal.Begin()
        LoggedInPortal.Cached("5a0c1e2d-7b8f-4c3a-9e6d-2f1b0a9c8d7e", 3100, 7, "6b1d2f3e-8c9a-4d4b-8f7e-3a2c1b0d9e8f", "CatalogStructure_Name", "Fasteners")
        LoggedInPortal.Rows("FROM terpCatalogsStructures", "CatalogStructure_ID, CatalogStructure_Parent_CatalogStructure_ID, CatalogStructure_ParentPath, CatalogStructure_Page, " &
            "CatalogStructure_Item_ID, CatalogStructure_ItemType_Dimension_ID, CatalogStructure_ExportTemplate_Dimension_ID, CatalogStructure_SkipEntry, CatalogStructure_IgnorePrint",
            7L, 0L, "", "", 0L, 0L, 0L, False, False)
        Dim element = LoggedInPortal.OpenedItem(GetType(CatalogElement), 3100, 7, "CatalogStructure_Catalog_ID", 3L)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Using engine As New ExportEngine(CType(element, CatalogElement), ExportEngine.ExportType.Print)
            ' The progress window the export opens (its table of counters made as its initializer makes it).
            engine.Progress = CType(LoggedInPortal.OpenedItem(GetType(ProgressItem), 1, 0), ProgressItem)
            GetType(ProgressItem).GetField("m_custom", flags).SetValue(engine.Progress, New Hashtable())
            ' As PrintCatalog does once the wizard is confirmed: the structure read, the settings taken.
            Dim export = CType(engine.ExportItem, PrintExport)
            GetType(PrintEngine).GetField("m_tbStructure", flags).SetValue(export, GetType(PrintEngine).GetMethod("GetCatalogStructureData", flags).Invoke(export, Nothing))
            export.PrintLanguages = "01"
            export.PrintFilesPath = folder
            GetType(PrintExport).GetMethod("OnPrintCatalog", flags).Invoke(export, {Dialog.DialogBase.Range.FromCurrent})
            Assert.Equal({"1/1", "Fasteners"}, {engine.Progress.ProgressText, engine.Progress.Line2})
        End Using
        Directory.Delete(folder, True)
    End Sub
End Class

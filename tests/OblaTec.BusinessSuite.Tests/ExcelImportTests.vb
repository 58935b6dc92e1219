Imports System.IO
Imports System.Reflection
Imports OblaTec.BusinessSuite.ImportExport.FromExcel
Imports OblaTec.BW2Browser.BusinessObjects
Imports XL = OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

''' <summary>
''' The Excel import of a sheet with a link column: the workbook is opened through Excel (the
''' Office stand-in), its header row read as the import reads it, and the data row's cells set on
''' the item as ImportBase.SetValues does for each row; the link column's value reaches the item.
''' </summary>
Public Class ExcelImportTests

    <Fact>
    Public Sub ALinkColumnsValueReachesTheItem()
        Dim portal = LoggedInPortal.Begin()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        IO.File.WriteAllText(file, "Product_Name" & vbTab & "Product_Unit_ID" & vbLf & "Bolt" & vbTab & "42" & vbLf)
        Try
            Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim import As New ImportBase(LoggedInPortal.OpenedItem(1, 0))
            ' As Import opens the chosen file and reads its header row.
            GetType(XL.Import).GetField("m_xlSheet", flags).SetValue(import, New XL.Workbook(portal, file, OblaTec.BW2Browser.Tools.OfficeIntegration.AccessMethod.Open).GetSheet(1))
            GetType(XL.Import).GetMethod("InitColumns", flags).Invoke(import, {""})
            ' The business object's link property (no browse list: the cell holds the id).
            Dim link = CType(Activator.CreateInstance(GetType(OblaTec.BW2Browser.Infos.PropertyInfo), True), OblaTec.BW2Browser.Infos.PropertyInfo)
            link.GetType().GetField("m_Name", flags).SetValue(link, "Product_Unit_ID")
            link.GetType().GetField("m_DataType", flags).SetValue(link, BusinessProperty.BusinessPropertyDataTypeEnum.tID)
            Dim item = LoggedInPortal.OpenedItem(2, 0, "Product_Unit_ID", 0L)
            GetType(ImportBase).GetField("m_ExcelDataRowIndex", flags).SetValue(import, 2)
            ' The link property under its column's index, as GetProperties maps the columns read.
            Dim column = CType(GetType(XL.Import).GetProperty("Columns", flags).GetValue(import), Hashtable)("product_unit_id")
            GetType(ImportBase).GetMethod("SetValues", flags).Invoke(import, {item, New Hashtable From {{column, link}}, ""})
            Assert.Equal(42L, CLng(item.Properties("Product_Unit_ID").Value))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class

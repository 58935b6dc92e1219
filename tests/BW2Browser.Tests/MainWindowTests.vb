Imports System.Reflection
Imports System.Windows.Forms
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools

''' <summary>
''' The start after a successful login: the portal's start item is shown in its own form, which is
''' the client's main window.
''' </summary>
Public Class MainWindowTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private Const ExplorerBoid As Long = 16001
    Private Const ExplorerGuid As String = "b7e5a0c2-0016-4e11-9d1f-5a2f0e7c1d16"
    Private Const SolutionGuid As String = "b7e5a0c2-0016-4e11-9d1f-5a2f0e7c1d00"

    <Fact>
    Public Sub TheStartItemsFormIsTheMainWindow()
        Dim p = LoggedInPortal.Begin()
        Dim app = p.Application
        ' Interactive, as the start makes it (batch mode refuses the main window's close).
        app.Interactive = True
        ' The licence the login receives (no module of its own for the explorer).
        Using ms As New MemoryStream()
            Call New OblaTec.BW2Global.LicenseInfo().Serialize(New BinaryWriter(ms), OblaTec.BW2Global.LicenseInfo.SerializationTag.ObjectMapping)
            ms.Position = 0
            ClientLicenseChecker.Initialize(New BinaryReader(ms))
        End Using
        FormWithControl.StartClient(p)
        Configure(p.ConfigurationInfo.BusinessSolutionInfos, 16000, SolutionGuid, Row("Type", 0, "ManagingPortalGUID", "", "Name", "BusinessSuite"))
        Configure(p.ConfigurationInfo.BusinessObjectInfos, ExplorerBoid, ExplorerGuid,
                  Row("BusinessSolutionGUID", SolutionGuid, "BrowserClass", "OblaTec.BusinessSuite.KnowledgeDesktop.Explorer", "CacheDefaultFormatShort", "",
                      "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "Explorer", "ItemTables", ""),
                  Row("Layout", Layout(Nothing)))
        ' The portal's start item is an item of the explorer's business object.
        LoggedInPortal.Rows("tbw2Items_1 ON tbw2Items.Item_BOID", "Item_Guid,Item_ID", ExplorerGuid, ExplorerBoid)
        LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = " & ExplorerBoid, "Item_ID,Item_BOID,Item_Guid", ExplorerBoid, ExplorerBoid, "{00000000-0000-0000-0000-000000000016}")
        ' The business objects the explorer names by GUID (appointment, task...) are known to the portal.
        LoggedInPortal.Rows("SELECT Item_ID, Item_BOID FROM tbw2Items WHERE Item_Guid", "Item_ID,Item_BOID", 20000L, 20000L)

        Dim form As Form = Global.BW2Browser.Program.ShowStartItem(app)
        Try
            Assert.IsType(Of OblaTec.BusinessSuite.KnowledgeDesktop.Explorer)(app.StartItem)
            Assert.True(CType(form, Forms.WindowsForm).IsMainForm)
            Assert.True(form.Visible)
            ' The explorer's status bar (its connection traffic) is on that form.
            Assert.Equal("0KB/0KB", app.StartItem.Host.StatusBar("CommInfo").CurrentCaption)
            ' Closing the main window closes its form, which ends the start's Application.Run.
            form.Close()
            Assert.True(form.IsDisposed, "the main window did not close")
        Finally
            If Not form.IsDisposed Then form.Dispose()
        End Try
    End Sub
End Class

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

    ''' <summary>A row of the given columns and values.</summary>
    Private Shared Function Row(ParamArray nameValues As Object()) As Table
        Dim t As New Table()
        For i = 0 To nameValues.Length - 1 Step 2
            t.Columns.Add(CStr(nameValues(i)), If(TypeOf nameValues(i + 1) Is Integer, OblaTec.BW2Global.DataTypeEnum.tInteger,
                                                If(TypeOf nameValues(i + 1) Is Byte(), OblaTec.BW2Global.DataTypeEnum.tByteArray, OblaTec.BW2Global.DataTypeEnum.tString)))
        Next
        t.Rows.Add(1)
        For i = 0 To nameValues.Length - 1 Step 2
            t.SetValue(0, CStr(nameValues(i)), nameValues(i + 1))
        Next
        Return t
    End Function

    ''' <summary>
    ''' A configuration record (business object, solution) as the portal's configuration update
    ''' sends it: its values, then its files (the layout).
    ''' </summary>
    Private Shared Sub Configure(infos As Object, id As Long, guid As String, values As Table, Optional files As Table = Nothing)
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(id) : bw.Write(guid) : bw.Write(1L)
        For Each t In {values, files, Nothing, Nothing, Nothing, Nothing}
            bw.Write(If(t Is Nothing, 0, 1))
            If t IsNot Nothing Then bw.Write(0) : t.WriteToBinaryWriter(bw)
        Next
        bw.Flush()
        ms.Position = 0
        infos.GetType().GetMethods(Flags).First(Function(m) m.Name = "Update" AndAlso m.GetParameters().Length = 1).Invoke(infos, {New BinaryReader(ms)})
    End Sub

    ''' <summary>
    ''' A form layout as the layout designer stores it (version 19): sizable, with tool bar, menu and
    ''' status bar, no containers.
    ''' </summary>
    Private Shared Function Layout() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        bw.Write(19) : bw.Write(0)
        For Each b In {True, True, False, True, True, True, True, True, False}
            bw.Write(b)
        Next
        bw.Write(CByte(0)) : bw.Write("")
        For Each n In {800, 600, 400, 300}
            bw.Write(n)
        Next
        bw.Write("") : bw.Write("") : bw.Write("")
        For i = 1 To 6
            bw.Write(False)
        Next
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub TheStartItemsFormIsTheMainWindow()
        Dim p = LoggedInPortal.Begin()
        Dim app = p.Application
        ' A login leaves a LoginItem as the start item until the start opens the portal's own.
        GetType(OblaTec.BW2Browser.Application).GetField("m_StartItem", Flags).SetValue(app, Activator.CreateInstance(GetType(BusinessObjects.LoginItem), Flags, Nothing, {app}, Nothing))
        ' The licence the login receives (no module of its own for the explorer).
        Using ms As New MemoryStream()
            Call New OblaTec.BW2Global.LicenseInfo().Serialize(New BinaryWriter(ms), OblaTec.BW2Global.LicenseInfo.SerializationTag.ObjectMapping)
            ms.Position = 0
            ClientLicenseChecker.Initialize(New BinaryReader(ms))
        End Using
        ' The client loads the assemblies of its folder (here the parts beside the test) and runs their Startups.
        For Each file In Directory.GetFiles(Path.GetDirectoryName(GetType(MainWindowTests).Assembly.Location))
            If Not (file.EndsWith(".dll") OrElse file.EndsWith(".exe")) OrElse Path.GetFileName(file).StartsWith("xunit") OrElse file.EndsWith(".Tests.dll") Then Continue For
            GetType(BusinessObjects.BusinessItems).GetMethod("ExtractFile", Flags).Invoke(app.BusinessItems(), {file, 2, StreamWriter.Null})
            GetType(Forms.Controls).GetMethod("ExtractFile", Flags).Invoke(app.Controls, {file})
        Next
        OblaTec.BW2Browser.Skin.BW2Skin.Instance.InitComplete()
        ' The user's folders the login makes.
        Directory.CreateDirectory(p.UserPath & "Streams")
        Directory.CreateDirectory(p.TempPath)
        Configure(p.ConfigurationInfo.BusinessSolutionInfos, 16000, SolutionGuid, Row("Type", 0, "ManagingPortalGUID", "", "Name", "BusinessSuite"))
        Configure(p.ConfigurationInfo.BusinessObjectInfos, ExplorerBoid, ExplorerGuid,
                  Row("BusinessSolutionGUID", SolutionGuid, "BrowserClass", "OblaTec.BusinessSuite.KnowledgeDesktop.Explorer", "CacheDefaultFormatShort", "",
                      "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "Explorer", "ItemTables", ""),
                  Row("Layout", Layout()))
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
        Finally
            form.Close()
        End Try
    End Sub
End Class

Imports System.Reflection
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.PublicObjects
Imports OblaTec.BW2Browser.Tools

Public Class ToolFindsTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A sync takes each queued row it imports off the queue with the import, so the next sync
    ''' does not import it again.
    ''' </summary>
    <Fact>
    Public Sub ASyncTakesTheImportedRowOffTheQueue()
        FormWithControl.Show(Nothing).Close()
        Dim p = LoggedInPortal.Portal()
        Dim pumpGuid As String = "b7e5a0c2-0017-4e11-9d1f-000000016950"
        Dim destGuid As String = "b7e5a0c2-0017-4e11-9d1f-000000016951"
        For Each bo In {New With {.ID = 16950L, .Guid = pumpGuid, .Class = "oblatec.bw2browser.publicobjects.datapump", .Tables = ""}, New With {.ID = 16951L, .Guid = destGuid, .Class = "", .Tables = "tDest"}}
            FormWithControl.Configure(p.ConfigurationInfo.BusinessObjectInfos, bo.ID, bo.Guid,
                      FormWithControl.Row("BusinessSolutionGUID", "b7e5a0c2-0017-4e11-9d1f-5a2f0e7c1d00", "BrowserClass", bo.Class, "CacheDefaultFormatShort", "",
                          "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "Test" & bo.ID, "ItemTables", bo.Tables),
                      FormWithControl.Row("Layout", FormWithControl.Layout(Nothing)))
        Next
        ' The destination's table in the schema the login reads.
        LoggedInPortal.Rows("ORDINAL_POSITION FROM INFORMATION_SCHEMA", "TABLE_NAME,COLUMN_NAME,ORDINAL_POSITION", "tDest", "Dest_ID", 1L)
        LoggedInPortal.Rows("DATA_TYPE LIKE", "TABLE_NAME,COLUMN_NAME,DATA_TYPE")
        p.ConfigurationInfo.Fill()
        Dim pump = CType(p.CreateItem(pumpGuid), DataPump)
        ' The saved pump (id 7) with its map of source table tSource, keyed by Nr.
        GetType(BusinessObjects.BusinessItem).GetField("m_ID", Flags).SetValue(pump, 7L)
        LoggedInPortal.Rows("FROM tbw2DataPumpMapObjects", "DataPumpMapObject_MapXML,DataPumpMapObject_SourceTableName,DataPumpMapObject_BusinessObjectGuid",
                            "<DataPumpMapObject><Source><KeyFormat>Nr</KeyFormat></Source></DataPumpMapObject>", "tSource", destGuid)
        pump.Initialize()
        LoggedInPortal.Rows("FROM tbw2DataPumpDBSourceItems", "DataPumpDBSource_Key,DataPumpDBSource_Table,DataPumpDBSource_Action,DataPumpDBSource_BOGuid", "12", "tSource", "CREATE", destGuid)
        LoggedInPortal.Rows("FROM tSource WHERE", "Nr", 12L)
        LoggedInPortal.Statements.Clear()
        pump.SyncToBW2()
        Assert.Contains(LoggedInPortal.Statements, Function(s) s.StartsWith("SQL DELETE TOP (1) FROM tbw2DataPumpDBSourceItems WHERE"))
    End Sub

    ''' <summary>
    ''' The drop-down list of 40 items of a field of the item, with the given item selected.
    ''' </summary>
    Private Function ShownList(ByVal dd As DropDown, ByVal item As BusinessObjects.BusinessItem, ByVal selected As Integer) As List
        Dim items As New ListItems(False)
        For i As Integer = 0 To 39
            items.Add(i, "Item " & i)
        Next
        items(selected).Selected = True
        dd.ShowListDropDown(CType(item.Host.Control("Control1"), Forms.Control).Container, New Rectangle(0, 0, 200, 20), items, True)
        Return CType(CType(GetType(DropDown).GetField("m_Form", Flags).GetValue(dd), DropDownForm).Ctrl, List)
    End Function

    ''' <summary>
    ''' The up key that selects the first item of a scrolled drop-down list scrolls to the top, so
    ''' the selected item stays in view.
    ''' </summary>
    <Fact>
    Public Sub UpToTheFirstItemScrollsTheListToTheTop()
        Dim item = FormWithControl.Show("List")
        Dim dd As New DropDown()
        Try
            Dim list = ShownList(dd, item, 1)
            Assert.True(list.ScrollV.Visible)
            list.ScrollV.Value = 1
            dd.MoveToPreviousItem()
            Assert.Equal(0, dd.GetSelectedItemIndex)
            Assert.Equal(0, list.ScrollV.Value)
        Finally
            dd.Hide()
            item.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The down key that selects the last item of a scrolled drop-down list keeps the list
    ''' scrolled to the end, so the selected item stays in view.
    ''' </summary>
    <Fact>
    Public Sub DownToTheLastItemKeepsTheListAtTheEnd()
        Dim item = FormWithControl.Show("List")
        Dim dd As New DropDown()
        Try
            Dim list = ShownList(dd, item, 38)
            Assert.True(list.ScrollV.Visible)
            list.ScrollV.Value = list.ScrollV.Max
            dd.MoveToNextItem()
            Assert.Equal(39, dd.GetSelectedItemIndex)
            Assert.Equal(list.ScrollV.Max, list.ScrollV.Value)
        Finally
            dd.Hide()
            item.Close()
        End Try
    End Sub

End Class

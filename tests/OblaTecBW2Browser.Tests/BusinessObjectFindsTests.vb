Imports System.Reflection
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Public Class BusinessObjectFindsTests

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' A property-change action whose stored value the user clears in its dialog and confirms
    ''' with OK keeps no stored value, so the value does not come back on reload.
    ''' </summary>
    <Fact>
    Public Sub AClearedValueOfAPropertyChangeActionIsNotStoredAgain()
        FormWithControl.Show(Nothing).Close()
        Dim p = LoggedInPortal.Portal()
        Dim boGuid As String = "404428f3-a172-4106-bcbe-6e986d9ae8b2"
        FormWithControl.Configure(p.ConfigurationInfo.BusinessObjectInfos, 16900, boGuid,
                  FormWithControl.Row("BusinessSolutionGUID", "b7e5a0c2-0017-4e11-9d1f-5a2f0e7c1d00", "BrowserClass", "oblatec.bw2browser.businessobjects.actionitem", "CacheDefaultFormatShort", "",
                      "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "ActionItem", "ItemTables", ""),
                  FormWithControl.Row("Layout", FormWithControl.Layout(Nothing)))
        Dim item = CType(p.CreateItem(boGuid), ActionItem)
        ' The row the parent object's property Account_Name gives the dialog's value grid.
        Dim values = CType(GetType(ActionItem).GetProperty("m_tbPropertyValues", Flags).GetValue(item), Table)
        values.Rows.Add(1)
        values.SetValue(0, "Name", "Account_Name")
        ' The object's actions table (as the object editor holds it) with the stored value "x".
        Dim stored As New Table()
        stored.Columns.Add("Name", DataTypeEnum.tString) : stored.Columns.Add("Value", DataTypeEnum.tString) : stored.Columns.Add("Null", DataTypeEnum.tBoolean)
        stored.Rows.Add(1)
        stored.SetValue(0, "Name", "Account_Name") : stored.SetValue(0, "Value", "x") : stored.SetValue(0, "Null", False)
        Dim actions As New Table()
        For Each c In {"Key", "CaptionKey", "ToolTipTextKey", "ActionTextKey", "PictureID", "Parameters", "RibbonProperties", "SQLRestriction", "CurrentCaption", "CustomString"}
            actions.Columns.Add(c, DataTypeEnum.tString)
        Next
        For Each c In {"Type", "ShowInToolbar", "RestrictionStyle", "GroupStructureType", "ItemOpenStyle", "ControlActionAvailability"}
            actions.Columns.Add(c, DataTypeEnum.tInteger)
        Next
        actions.Columns.Add("SecurityEnabled", DataTypeEnum.tBoolean)
        actions.Columns.Add("Roles", DataTypeEnum.tByteArray) : actions.Columns.Add("TablePropertyValues", DataTypeEnum.tByteArray)
        actions.Rows.Add(1)
        actions.CurrentRowIndex = 0
        actions.SetValue(0, "Key", "SetName") : actions.SetValue(0, "Type", 4) : actions.SetValue(0, "TablePropertyValues", stored.GetBytes())
        item.Table = actions
        Assert.Equal("x", CStr(values.GetValue(0, "Value")))
        ' The user clears the value and confirms with OK.
        values.SetValue(0, "Value", "")
        item.Properties("Button").Value = 1
        item.Close()
        stored = New Table()
        stored.SetBytes(CType(actions.GetValue(0, "TablePropertyValues"), Byte()))
        Assert.Equal(0, stored.RowCount)
    End Sub

    ''' <summary>
    ''' A stream property removed by its plain name is gone by its alias too.
    ''' </summary>
    <Fact>
    Public Sub AStreamPropertyRemovedByItsNameIsGoneByItsAlias()
        BusinessItemConstructor.m_constructors(Threading.Thread.CurrentThread) = New BusinessItemConstructor(CType(Nothing, Portal))
        Try
            Dim props As New BusinessProperties(Nothing, New BusinessItem())
            props.Add("Total", BusinessProperties.StreamTableField.Stream_Stream2, BusinessProperty.BusinessPropertyDataTypeEnum.tString)
            props.Remove("Total")
            Assert.False(props.Exists("Stream2_Total"))
        Finally
            BusinessItemConstructor.m_constructors.Remove(Threading.Thread.CurrentThread)
        End Try
    End Sub

End Class

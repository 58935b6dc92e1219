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

    ''' <summary>
    ''' The new-object wizard's remove button takes all entries selected in the added list away.
    ''' </summary>
    <Fact>
    Public Sub TheWizardRemovesEverySelectedAddedEntry()
        FormWithControl.Show(Nothing).Close()
        Dim p = LoggedInPortal.Portal()
        Dim boGuid As String = "4b72177c-a6d5-4eab-8f68-304a4a28b082"
        FormWithControl.Configure(p.ConfigurationInfo.BusinessObjectInfos, 16901, boGuid,
                  FormWithControl.Row("BusinessSolutionGUID", "b7e5a0c2-0017-4e11-9d1f-5a2f0e7c1d00", "BrowserClass", "oblatec.bw2browser.businessobjects.createbusinessobjectwizard", "CacheDefaultFormatShort", "",
                      "CacheDefaultFormatMedium", "", "CacheDefaultFormatLong", "", "CachedProperties", "", "CacheFilter", "", "Code", "Wizard", "ItemTables", ""),
                  FormWithControl.Row("Layout", Layout(Entry("List", "ListAvailable"), Entry("List", "ListAdded"), Entry("Button", "ButtonRemove"))))
        Dim wizard = CType(p.CreateItem(boGuid), CreateBusinessObjectWizard)
        wizard.Show()
        Try
            Dim added = wizard.GetSelected()
            For Each t In {"tbA", "tbB", "tbC"}
                added.Add(t, t)
            Next
            added(0).Selected = True : added(1).Selected = True
            wizard.CallOnControlEvent(wizard.Host("ButtonRemove"), New Forms.ControlEventArg("Click"))
            Assert.Equal({"tbC"}, Enumerable.Range(0, added.Count).Select(Function(i) CStr(added(i).Key)))
        Finally
            wizard.Close()
        End Try
    End Sub

    ''' <summary>FormWithControl's layout with the given control entries on its page.</summary>
    Private Function Layout(ParamArray entries As String()) As Byte()
        Dim s = Latin1.GetString(FormWithControl.Layout("List"))
        Dim at = s.IndexOf(ChrW(4) & "List")
        Return Latin1.GetBytes(s.Substring(0, at - 4) & Latin1.GetString(BitConverter.GetBytes(entries.Length)) & String.Concat(entries) & s.Substring(s.Length - 5))
    End Function

    ''' <summary>FormWithControl's entry of one control of the type, under the name.</summary>
    Private Function Entry(type As String, name As String) As String
        Dim s = Latin1.GetString(FormWithControl.Layout(type))
        Dim at = s.IndexOf(ChrW(type.Length) & type)
        Return s.Substring(at, s.Length - 5 - at).Replace(ChrW(8) & "Control1", ChrW(name.Length) & name)
    End Function

    Private ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

End Class

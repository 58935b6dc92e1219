' Fills the TGTranslations tree grid with its own data and opens its items. A refresh loads
' translations of one fixed business solution GUID. For every ID column of matching user tables
' not translated yet, it adds a pseudo row with a negative ID and BOID 123. Opening a pseudo row
' creates a new translation prefilled with that column name; other rows open their existing item.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Public Class CustomizingTranslations
  Inherits BusinessSuiteBase

  Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

    ' Both name and type are checked, so the DirectCast to TreeGrid below holds.
    If sender.Name = "TGTranslations" AndAlso TypeOf sender Is Controls.TreeGrid Then

      If TypeOf e Is Controls.TreeGrid.RefreshingData Then
        ' Note: Handling of this message (e) is to fill the treegrid with the data OUR way

        Dim specificCustomizingTranslationTable As OblaTec.BW2Browser.Tools.Table = MyBase.GetTable( _
                "SELECT Translation_ID, Translation_BOID, Translation_Code, Translation_Type FROM tbw2Translations " & _
                "WHERE Translation_BusinessSolution_GUID = 'bb6a8a90-5d25-401f-98dc-68c6ee5fafa5'")

        ' Reads SQL Server's sysobjects and syscolumns; [_] escapes the underscore so only column
        ' names ending in a literal _ID match.
        Dim sqlQueryToFindTableIDs As String = "SELECT t.name AS TableName, col.name AS ColumnName "
        sqlQueryToFindTableIDs += "FROM dbo.sysobjects t INNER JOIN dbo.syscolumns col ON t.id = col.id "
        ' ID columns of user tables whose names match terp%2.
        sqlQueryToFindTableIDs += "WHERE t.xtype = 'U' AND t.name LIKE 'terp%2' AND col.name LIKE '%[_]ID'"

        Dim existingTableWITHID As OblaTec.BW2Browser.Tools.Table = GetTable(sqlQueryToFindTableIDs)
        ' Without ID columns the plain translation rows are shown unchanged.
        If existingTableWITHID Is Nothing OrElse existingTableWITHID.RowCount <= 0 Then
          DirectCast(e, Controls.TreeGrid.RefreshingData).Table = specificCustomizingTranslationTable
          Return
        End If

        Dim resultTable As OblaTec.BW2Browser.Tools.Table = specificCustomizingTranslationTable.Clone

        'temporary, while translation ID is before name
        resultTable.Columns.Delete(resultTable.Columns.Column("Translation_ID"))
        ' Dropping and re-adding Translation_ID moves it to the last column; its values are copied
        ' back by row index.
        resultTable.Columns.Add("Translation_ID", DataTypeEnum.tLong)

        Dim i As Integer
        For i = 0 To specificCustomizingTranslationTable.RowCount - 1
          resultTable.SetValue(i, "Translation_ID", specificCustomizingTranslationTable.GetValue(i, "Translation_ID"))
        Next i

        'find out those elements that are not translated yet

        Dim rowCountStart As Integer = resultTable.RowCount

        For i = 0 To existingTableWITHID.RowCount - 1

          Dim tableName As String = CStr(existingTableWITHID.GetValue(i, 0))
          Dim tableIDColName As String = CStr(existingTableWITHID.GetValue(i, 1))

          ' A column counts as translated when some Translation_Code equals its name.
          Dim existNoRow As Integer = specificCustomizingTranslationTable.GetRowIndex(tableIDColName, "Translation_Code")
          If existNoRow >= 0 AndAlso existNoRow < specificCustomizingTranslationTable.RowCount Then
            Continue For
          End If

          'add row for tableIDColName
          Dim PseudoTranslationID As Long = Long.MinValue + rowCountStart + i + 1
          resultTable.Rows.Add(1)
          resultTable.SetValue(resultTable.RowCount - 1, "Translation_ID", PseudoTranslationID)
          ' 123 marks pseudo rows; the OpenItem branch checks for it.
          resultTable.SetValue(resultTable.RowCount - 1, "Translation_BOID", 123)
          resultTable.SetValue(resultTable.RowCount - 1, "Translation_Code", tableIDColName)
          resultTable.SetValue(resultTable.RowCount - 1, "Translation_Type", tableName)

        Next i

        DirectCast(e, Controls.TreeGrid.RefreshingData).Table = resultTable


      ElseIf e.Name = "MenuItem.OpenItem" Then
        'Note: Handling this message is to open/show an item (Users, Folders etc)
        e.Handled = True

        Dim tg As Global.OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(sender, Global.OblaTec.BW2Browser.Controls.TreeGrid)
        Dim ItemBOIDs() As Long
        ' GetSelectedIDs returns the IDs and fills ItemBOIDs with the BOIDs in the same order.
        Dim ItemIDs() As Long = tg.GetSelectedIDs(ItemBOIDs)
        Dim BusinessItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing

        Try
          For i As Integer = 0 To ItemIDs.GetUpperBound(0)

            'If false, the open-able elements are available here: Customizing->Translations
            If ItemBOIDs(i) = 123 Then
              ' The pseudo row's code is read from the tree's inner table at the row of the
              ' selected ID; the item is only shown, not saved.
              BusinessItem = CreateItem("36c4a51a-a5ca-42df-beea-e36eb787b30e", False)
              BusinessItem.Properties("Translation_BusinessSolution_GUID").Value = "bb6a8a90-5d25-401f-98dc-68c6ee5fafa5"
              BusinessItem.Properties("Translation_Code").Value = CStr(tg.InnerTable.GetValue(tg.GetRowIndex(ItemIDs(i)), "Translation_Code"))
              BusinessItem.Show()

            Else
              BusinessItem = OpenItem(ItemIDs(i), ItemBOIDs(i), BusinessItem.OpenStyle.Normal)
              BusinessItem.Show()

            End If
          Next i

        Catch ex As Exception
          ' Errors are logged, and only the most recently created or opened item is closed.
          Portal.Trace.Log(ex, Me)
          If BusinessItem IsNot Nothing Then
            BusinessItem.Close()
            BusinessItem = Nothing
          End If
        End Try

      End If
    End If
  End Sub

End Class

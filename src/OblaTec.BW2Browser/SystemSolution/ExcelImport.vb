' Imports spreadsheet rows into business items. GetItems collects the contiguous non-empty rows
' starting at StartDataRowIndex. UpdateItems then opens each item for write by its key column
' value, lets hooks cancel or adjust it, copies the other columns in through SetValues and
' SetProperty, and saves it into the shared DBScript. m_ExcelDataRowIndex tracks the current row,
' so OnImport can prefix any failure with the row number.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Portals
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace SystemSolution

  Public Class ExcelImport
    Inherits Tools.OfficeIntegration.Excel.Import
    Protected m_BItem As BusinessItem
    ''' <summary>
    ''' Column whose value is passed to OpenItem to find the item; SetValues skips it.
    ''' </summary>
    Private m_KeyColumn As String = ""
    ''' <summary>
    ''' Current sheet row. GetItems restores it after scanning, and UpdateItems sets it from each
    ''' item's key.
    ''' </summary>
    Protected m_ExcelDataRowIndex As Integer = 1

    ''' <summary>
    ''' Caption key used for the status text and the progress bar caption during import.
    ''' </summary>
    Friend m_ProgressCaptionKey As String = ""


    Public Sub New(BItem As BusinessItem, KeyColumn As String)
      MyBase.New(BItem)
      Me.m_BItem = BItem
      Me.m_KeyColumn = KeyColumn

    End Sub

    ''' <summary>
    ''' Wraps any failure, including an empty sheet, in a new exception. Its message is the
    ''' AtExcelRow caption with [{RowIndex}] replaced by the current row, followed by the original
    ''' message.
    ''' </summary>
    Protected Overrides Sub OnImport(ByVal DBS As DBScript)
      Dim ErrorMessage As String = BusinessItem.GetCaptionByKey("ActionFailed")
      Dim GotoErrorCaption As String = BusinessItem.GetCaptionByKey("AtExcelRow")
      m_ExcelDataRowIndex = Me.StartDataRowIndex
      Try
        BusinessItem.Application.StatusProgressText = BusinessItem.GetCaptionByKey(m_ProgressCaptionKey)
        Dim sl As SortedList = GetItems()
        If sl.Count <= 0 Then Throw New Exception(BusinessItem.GetCaptionByKey("ExcelErrorNoData"))
        UpdateItems(DBS, sl)
      Catch ex As Exception
        Dim s As String = ""

        If m_ExcelDataRowIndex <> -1 Then
          s &= " " & Replace(GotoErrorCaption, "[{RowIndex}]", CStr(m_ExcelDataRowIndex), 1, -1, CompareMethod.Text)
        End If
        s &= " " & ex.Message
        Throw New Exception(s)
      End Try
    End Sub

    ''' <summary>
    ''' Per-row hooks: OnBeforeUpdateItem can set Cancel to skip the row. OnUpdateItem runs on the
    ''' opened item before the sheet values are applied, so sheet values win. OnAfterSaveItem
    ''' receives the saved item's GUID.
    ''' </summary>
    Protected Overridable Sub OnBeforeUpdateItem(ByVal DBS As DBScript, ByRef Cancel As Boolean)
    End Sub

    Protected Overridable Sub OnUpdateItem(ByVal DBS As DBScript, ToBItem As BusinessItem)
    End Sub

    Protected Overridable Sub OnAfterSaveItem(ByVal DBS As DBScript, BItemGUID As String)
    End Sub

    ''' <summary>
    ''' The SortedList keys are sheet row numbers, so m_ExcelDataRowIndex is taken from the key
    ''' before each row, and the += 1 below is replaced on the next pass. A failing row is logged
    ''' and rethrown, which ends the import; Finally still closes the item.
    ''' </summary>
    Protected Overridable Sub UpdateItems(ByVal DBS As DBScript, Items As SortedList)
      For i = 0 To Items.Count - 1
        m_ExcelDataRowIndex = CInt(Items.GetKey(i))
        Dim Cancel As Boolean = False
        OnBeforeUpdateItem(DBS, Cancel)

        If Not Cancel Then
          Dim KeyValues As String = GetValue(m_ExcelDataRowIndex, m_KeyColumn)
          Dim Item As BusinessItem = Nothing
          Try
            Item = m_BItem.OpenItem(KeyValues, BusinessItem.OpenStyle.OpenForWrite)
            OnUpdateItem(DBS, Item)
            SetValues(Item)
            Item.SaveAndCloseToDBScript(DBS, False)

            OnAfterSaveItem(DBS, Item.GUID)
          Catch ex As Exception
            BusinessItem.Portal.Trace.Log(ex, BusinessItem)
            Throw
          Finally
            If Item IsNot Nothing Then
              Item.Close()
              Item = Nothing
            End If
          End Try
        End If

        m_ExcelDataRowIndex += 1
        ' Maps rows onto 20..100. With 4 rows, the first gives CInt(0.25*80)+20 = 40 and the last
        ' gives 100. Cancelled rows still advance the bar.
        Dim Progress As Integer = CInt((i + 1) / Items.Count * 80) + 20
        BusinessItem.UpdateProgressBar(Progress, m_ProgressCaptionKey)
      Next
    End Sub
    Protected Overridable Sub OnSetProperty(Prop As BusinessProperty, Value As String, ByRef Cancel As Boolean)
    End Sub
    ''' <summary>
    ''' Converts the trimmed cell text to the property's type. A conversion error is only logged, so
    ''' the property keeps its value and the import continues.
    ''' </summary>
    Protected Overridable Sub SetProperty(Prop As BusinessProperty, Value As String)
      Try

        Dim Cancel As Boolean = False

        OnSetProperty(Prop, Value, Cancel)
        If Cancel Then Return

        Select Case Prop.DataType
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
            ' For numbers, nonzero is True. For text, only "true" in any case is True, so blank or
            ' other text gives False.
            If IsNumeric(Value) Then
              If CInt(Value) <> 0 Then Prop.Value = True Else Prop.Value = False
            Else
              If Value.ToLower(Globalization.CultureInfo.InvariantCulture) = "true" Then
                Prop.Value = True
              Else
                Prop.Value = False
              End If
            End If

          Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate

            ' A numeric cell is read as DateTime ticks; text must match yyyy-MM-dd HH:mm:ss
            ' exactly.
            If (IsNumeric(Value)) Then
              Prop.Value = New DateTime(CLng(Value))
            Else
              Prop.Value = DateTime.ParseExact(Value, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If

          Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
            If Prop.BrowseGUID <> "" Then
              'Actually we know what the ID refers to so we cannot just put a string value into it (unless we know 
              'we do want to do that!)
            Else
              Prop.Value = Value
            End If
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
            Prop.Value = CDec(Value)
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger
            Prop.Value = CInt(Value)
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tNone, BusinessProperty.BusinessPropertyDataTypeEnum.tString
            ' Blank text leaves the property unchanged, so ---!!!--- is the way to clear it. The
            ' tokens [{||||}] and [{||--}] are turned back into line feed and tab.
            If Trim(Value) = "" Then
              'don't change the original value
            ElseIf Trim(Value) = "---!!!---" Then
              Value = ""
              Prop.Value = Value
            Else
              Value = Replace(Value, "[{||||}]", vbLf, 1, -1, CompareMethod.Text)
              Value = Replace(Value, "[{||--}]", vbTab, 1, -1, CompareMethod.Text)
              Prop.Value = Value
            End If
          Case Else
            Dim s As String = m_BItem.GetCaptionByKey("ExcelErrorDatatypeNotSupported")
            s = Replace(s, "[{ColumnName}]", Prop.Name, 1, -1, CompareMethod.Text)
            s = Replace(s, "[{datatype}]", Prop.DataType.ToString, 1, -1, CompareMethod.Text)
            m_BItem.Portal.Trace.Log(s, m_BItem)
            Exit Sub
        End Select

      Catch ex As Exception
        m_BItem.Portal.Trace.Log(ex.Message, m_BItem)
      End Try
    End Sub

    ''' <summary>
    ''' Copies each mapped column of the current row into BItem, except the key column and any
    ''' column with no property of the same name.
    ''' </summary>
    Protected Sub SetValues(ByVal BItem As BusinessItem)
      Dim en As IEnumerator = Columns.Keys.GetEnumerator
      While en.MoveNext
        Dim ColumnName As String = CStr(en.Current)
        Dim ColumnIndex As Integer = CInt(Columns(en.Current))

        If ColumnName <> m_KeyColumn Then
          If BItem.Properties.Exists(ColumnName) Then
            Dim Prop As BusinessProperty = BItem.Properties(ColumnName)
            Dim sValue As String = GetValue(m_ExcelDataRowIndex, ColumnIndex)
            If sValue Is Nothing Then sValue = ""
            SetProperty(Prop, Trim(sValue))
          End If
        End If
      End While
    End Sub

    ''' <summary>
    ''' Scans down from the current row until the first row with no non-null cell, and returns those
    ''' row numbers as keys with unused values. It then restores m_ExcelDataRowIndex. Excel's row
    ''' Value is a 1-based 2-D array, hence GetValue(1, i).
    ''' </summary>
    Protected Overridable Function GetItems() As SortedList
      Dim rtn As New SortedList
      Dim RowIndexStart As Integer = m_ExcelDataRowIndex
      Dim all As Array = Sheet.InnerSheet.Cells(m_ExcelDataRowIndex, 1).EntireRow.Value
      Dim HasData As Boolean = False
      For i As Integer = 1 To all.Length
        If all.GetValue(1, i) IsNot Nothing Then
          HasData = True
          Exit For
        End If
      Next

      While HasData
        rtn.Add(m_ExcelDataRowIndex, "")
        m_ExcelDataRowIndex += 1
        all = Sheet.InnerSheet.Cells(m_ExcelDataRowIndex, 1).EntireRow.Value
        HasData = False
        For i As Integer = 1 To all.Length
          If all.GetValue(1, i) IsNot Nothing Then
            HasData = True
            Exit For
          End If
        Next

      End While


      m_ExcelDataRowIndex = RowIndexStart
      Return rtn
    End Function

  End Class

End Namespace

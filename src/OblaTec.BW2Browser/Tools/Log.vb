' Collects log entries in memory, in the order they are logged, and writes them all out in one of
' three formats chosen by SaveAs. Each Log* method fills a LogItem structure and appends a copy to
' m_LogItems. WriteFile then hands the whole list to the text, tab-separated or Excel writer. The
' Excel writer first writes a tab-separated temp file through WriteCSVFile and imports it into a
' workbook. Writing does not clear the list, so calling WriteFile again writes every entry again.
Option Strict On
Namespace Tools
Public Class Log
    ''' <summary>
    ''' Holds boxed copies of LogItem structures. After Dispose it is Nothing, so any later logging
    ''' or writing call fails.
    ''' </summary>
    Dim m_LogItems As ArrayList = New ArrayList
    ''' <summary>
    ''' Format used by WriteFile; text unless SaveAs is changed.
    ''' </summary>
    Dim m_SaveType As SaveType = SaveType.Text
    ''' <summary>
    ''' Used only by the Excel export, for the portal's temp path, tracing and captions.
    ''' </summary>
    Dim m_BItem As BusinessObjects.BusinessItem = Nothing

    Public Sub New(ByVal BItem As BusinessObjects.BusinessItem)
        m_BItem = BItem
    End Sub

    Public Sub Dispose()
        ' Resume Next lets a second Dispose run without throwing when m_LogItems is already
        ' Nothing.
        On Error Resume Next
        m_LogItems.Clear()
        m_LogItems = Nothing
        m_BItem = Nothing
    End Sub

    Public Property SaveAs() As SaveType
        Get
            Return m_SaveType
        End Get
        Set(ByVal Value As SaveType)
            m_SaveType = Value
        End Set
    End Property

    Public Sub LogInformation(ByVal ItemCode As String, _
        ByVal ColumnName As String, ByVal Value As String, ByVal Message As String)
        ' LogItem is a structure, so t is a local value filled in place and copied into the list
        ' by Add; PropertyName is left as Nothing here.
        Dim t As LogItem
        With t
            .ItemCode = ItemCode
            .LogType = LogType.Information
            .ColumnName = ColumnName
            .Value = Value
            .Message = Message
        End With
        m_LogItems.Add(t)
    End Sub

    Public Sub LogChangedProperty(ByVal ItemCode As String, ByVal Item As BusinessObjects.BusinessItem, _
    ByVal ColumnName As String, ByVal Prop As BusinessObjects.BusinessProperty, Optional ByVal Message As String = "")
        ' Item supplies the portal for the lookups below; m_BItem is not used here.
        Dim oldValue As Object = Prop.OriginalValue, newValue As Object = Prop.Value
        Dim t As LogItem
        With t
            Dim text As String
            .ItemCode = ItemCode
            .LogType = LogType.Changed
            .PropertyName = Prop.Name
            .ColumnName = ColumnName
            ' For ID-typed properties the stored value is the item's medium text from the portal
            ' cache, and GUID values are first resolved to an ID; other types are converted with
            ' CStr.
            Select Case Prop.DataType
                Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
                    .Value = Item.Portal.Cache.GetItemTextMedium(CLng(newValue))
                Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    .Value = Item.Portal.Cache.GetItemTextMedium(Item.Portal.GetItemIDbyGUID(CStr(newValue)))
                Case Else
                    .Value = CStr(newValue)
            End Select
            text = "Old Value: "
            ' The old value is turned into text the same way as the new one, so both sides of the
            ' change read alike.
            Select Case Prop.DataType
                Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID
                    text += Item.Portal.Cache.GetItemTextMedium(CLng(oldValue))
                Case BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                    text += Item.Portal.Cache.GetItemTextMedium(Item.Portal.GetItemIDbyGUID(CStr(oldValue)))
                Case Else
                    text += CStr(oldValue)
            End Select
            ' Example: a plain property changed from 5 to 7 with no Message gives Value "7" and
            ' Message "Old Value: 5; ".
            .Message = text + "; " + Message
        End With
        m_LogItems.Add(t)
    End Sub

    Public Sub LogExcelFailure(ByVal ItemCode As String, ByVal ColumnName As String, ByVal Value As String, ByVal Message As String)
        Dim t As LogItem
        With t
            .ItemCode = ItemCode
            .LogType = LogType.ExcelFailure
            .ColumnName = ColumnName
            .Value = Value
            .Message = Message
        End With
        m_LogItems.Add(t)
    End Sub

    ''' <summary>
    ''' ItemCode defaults to "general" for failures not tied to one item; empty ColumnName and Value
    ''' keep the output columns aligned.
    ''' </summary>
    Public Sub LogFailure(ByVal Message As String, Optional ByVal ItemCode As String = "general")
        Dim t As LogItem
        With t
            .ItemCode = ItemCode
            .LogType = LogType.Failure
            .ColumnName = ""
            .Value = ""
            .Message = Message
        End With
        m_LogItems.Add(t)
    End Sub

    Public Sub LogInternalError(ByVal Message As String, Optional ByVal ItemCode As String = "general")
        Dim t As LogItem
        With t
            .ItemCode = ItemCode
            .LogType = LogType.InternalFailure
            .ColumnName = ""
            .Value = ""
            .Message = Message
        End With
        m_LogItems.Add(t)
    End Sub

    Public Sub WriteFile(ByVal FileName As String)
        ' A SaveType outside these three cases writes no file.
        Select Case m_SaveType
            Case Log.SaveType.Text
                WriteTextFile(FileName)
            Case Log.SaveType.CSV
                WriteCSVFile(FileName)
            Case Log.SaveType.Excel
                WriteExcelFile(FileName)
        End Select
    End Sub

    Protected Sub WriteTextFile(ByVal FileName As String)
        ' FileMode.Create replaces any existing file; the text is written in the system's default
        ' ANSI encoding.
        Using fstream As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
            Using sw As New IO.StreamWriter(fstream, _
                    System.Text.Encoding.Default)
                Dim i As Integer
                For i = 0 To m_LogItems.Count - 1
                    Dim item As LogItem = CType(m_LogItems.Item(i), LogItem)
                    sw.WriteLine(GetTextLine(item))
                Next
            End Using
        End Using
    End Sub

    Protected Function GetTextLine(ByVal li As LogItem) As String
        Dim message As String

        ' The timestamp is taken when the line is written, not when the entry was logged, so the
        ' lines of one file share nearly the same time.
        message = Format(Date.Now, "yyyy.MM.dd HH:mm.ss") + " - " + li.ItemCode
        Select Case li.LogType
            Case LogType.Created
                message += " - created - "
            Case LogType.Changed
                message += " - updated - " + li.ColumnName + " - " + li.Value + " - "
            Case LogType.ExcelFailure
                message += " - failure - " + li.ColumnName + " - " + li.Value + " - "
            Case LogType.Failure
                message += " - failure - "
            Case Log.LogType.Information
                message += " - information - " + li.ColumnName + " - " + li.Value + " - "
            Case Log.LogType.InternalFailure
                message += " - internalfailure - "
        End Select

        message += li.Message
        Return message
    End Function

    Protected Sub WriteCSVFile(ByVal FileName As String)
        Using fstream As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
            Using sw As New IO.StreamWriter(fstream, _
                    System.Text.Encoding.Unicode)
                Dim i As Integer
                ' Columns are separated by tabs and the file is UTF-16 (Encoding.Unicode), with a
                ' six-column header.
                Dim separator As Char = ControlChars.Tab
                sw.Write("Date" & separator)
                sw.Write("ItemCode" & separator)
                sw.Write("Action" & separator)
                sw.Write("ColumnName" & separator)
                sw.Write("Value" & separator)
                sw.WriteLine("Message")

                For i = 0 To m_LogItems.Count - 1
                    Dim item As LogItem = CType(m_LogItems.Item(i), LogItem)
                    WriteCSVRow(item, sw)
                Next
            End Using
        End Using
    End Sub

    Protected Sub WriteCSVRow(ByVal li As LogItem, ByVal sw As IO.StreamWriter)
        Dim separator As Char = ControlChars.Tab
        sw.Write(Format(Date.Now, "yyyy.MM.dd HH:mm.ss") & separator)
        sw.Write(li.ItemCode & separator)
        Select Case li.LogType
            Case LogType.Created
                sw.Write("created" & separator)
            Case LogType.Changed
                sw.Write("updated" & separator)
                sw.Write(li.ColumnName & separator)
                sw.Write(li.Value & separator)
            Case LogType.ExcelFailure
                sw.Write("failure" & separator)
                sw.Write(li.ColumnName & separator)
                sw.Write(li.Value & separator)
            Case LogType.Failure
                ' Three separators leave ColumnName and Value empty, so the message still lands in
                ' the sixth, Message column.
                sw.Write("failure" & separator & separator & separator)
            Case Log.LogType.Information
                sw.Write("information" & separator)
                sw.Write(li.ColumnName & separator)
                sw.Write(li.Value & separator)
            Case Log.LogType.InternalFailure
                sw.Write("internalfailure" & separator & separator & separator)
        End Select

        sw.WriteLine(li.Message)
    End Sub

    Protected Sub WriteExcelFile(ByVal FileName As String)
        ' Without Excel the condition is only traced, and FileName is not written.
        If OfficeIntegration.Excel.Application.ExcelInstalled = False Then
            m_BItem.Portal.Trace.Log(OfficeIntegration.Utilities.GetApplicationNotInstalledCaption(m_BItem.Portal, "Excel"), m_BItem)
            Exit Sub
        End If

        Dim w As OfficeIntegration.Excel.Workbook = Nothing
        Dim sht As OfficeIntegration.Excel.Workbook.Sheet = Nothing
        ' A GUID name keeps separate exports from sharing one temp file.
        Dim TempFilename As String = System.Guid.NewGuid.ToString & ".csv"
        Try 'saving failed and a message has been shown to the user
            If System.IO.Directory.Exists(m_BItem.Portal.TempPath) = False Then
                System.IO.Directory.CreateDirectory(m_BItem.Portal.TempPath)
            End If
            Dim TempName = m_BItem.Portal.TempPath & TempFilename
            ' The entries go first into the temp file, which the workbook imports into sheet 1
            ' starting at row 1, column 1, before saving under FileName.
            WriteCSVFile(TempName)
            w = New OfficeIntegration.Excel.Workbook(m_BItem.Portal)
            sht = w.GetSheet(1)
            w.ImportCSVData(sht, TempFilename, 1, 1, Nothing)
            w.SaveAs(FileName)
        Catch ex As Exception
            m_BItem.Portal.Trace.BW2Trace(ex, Me)
            ' Setting each reference to Nothing after releasing it stops the Finally block from
            ' releasing it a second time.
            If sht IsNot Nothing Then sht.Release() : sht = Nothing
            If w IsNot Nothing Then w.Close(False) : w = Nothing
            ' The error is traced and shown in a message box but not rethrown, so WriteFile
            ' returns normally after a failed export.
            MsgBox(m_BItem.GetCaptionByKey("BW2ExcelExportFailed") & vbNewLine & ex.Message)
        Finally
            If sht IsNot Nothing Then sht.Release() : sht = Nothing
            If w IsNot Nothing Then w.Close(False) : w = Nothing
            ' Errors while deleting the temp file are swallowed, so cleanup cannot replace the
            ' export's own result or error.
            Try
                If System.IO.File.Exists(m_BItem.Portal.TempPath & TempFilename) Then System.IO.File.Delete(m_BItem.Portal.TempPath & TempFilename)
            Catch
            End Try
        End Try
    End Sub

    Public Enum SaveType
        Text = 1
        Excel = 2
        CSV = 3
    End Enum

    Public Enum LogType
        Changed = 1
        ExcelFailure = 2
        Failure = 3
        Created = 4
        Information = 5
        InternalFailure = 6
    End Enum

    ''' <summary>
    ''' Value holds display text, not the raw property value; PropertyName is set only by
    ''' LogChangedProperty.
    ''' </summary>
    Public Structure LogItem
        Public ItemCode As String
        Public LogType As Log.LogType
        Public PropertyName As String
        Public ColumnName As String
        Public Value As String
        Public Message As String
    End Structure

End Class
End Namespace

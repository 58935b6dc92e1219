' Finds the rows of one table, limited to a single business object, whose configured text columns
' still hold RTF or bw2html text, and rewrites those values as HTML. Convert() gathers the
' matching row IDs with two queries and hands them to Convert(itemIds), which reads and writes
' them in batches, one DBScript transaction per batch. For each row, ConvertPropertiesToDBScript
' queues a backup and an update for every convertible column. It then turns the image files that
' appear in the shared temp folder into attachments of that row and deletes the folder. The public
' counters accumulate across calls, and ProgressChanged reports progress while the batches run.
Imports System.Text
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Controls

Public Class ConvertRtfTovNextHtml

#Region "CONSTANTS"

    ''' <summary>
    ''' Folder prefix that the regex in ConvertPropertyToDBScript looks for in src attributes of the
    ''' converted HTML, so those image links can be redirected to m_GetImageUrl.
    ''' </summary>
    Private Const ImageTempFilesFolderName As String = "Temp_files"

#End Region

#Region "VARIABLES"

    ''' <summary>
    ''' One subfolder under the portal temp path, fixed in the constructor and reused for every row:
    ''' it is created before a row's columns are converted and deleted after its attachments are
    ''' queued.
    ''' </summary>
    Private m_ConversionImagePath As String
    Private m_GetImageUrl As String
    Private m_HtmlPropertyNames As IEnumerable(Of String)
    Private m_TableName As String
    Private m_IDColumnName As String
    Private m_BOIDColumnName As String
    Private m_Boid As Long
    ''' <summary>
    ''' Number of item IDs read and written in one transaction.
    ''' </summary>
    Private m_BatchSize As Integer = 10

    ''' <summary>
    ''' Cumulative counters. The attachment and value counters are reset to their values from before
    ''' a batch if that batch fails; the row counter only grows after a batch executes.
    ''' </summary>
    Private m_AttachmentCounter As Integer
    Private m_ConvertedValueCounter As Integer
    Private m_ConvertedRowCounter As Integer
    Private m_TotalRowCounter As Integer

#End Region

#Region "PROPERTIES"

    Private ReadOnly Property Portal As OblaTec.BW2Browser.Portal
        Get
            Return OblaTec.BW2Browser.Portal.CurrentInstance
        End Get
    End Property

    Private ReadOnly Property ConversionImagePath As String
        Get
            Return m_ConversionImagePath
        End Get
    End Property

#End Region

#Region "ProgressChanqed"

    Public Event ProgressChanged As EventHandler(Of Nortavex.ProgressEventArgs)

#End Region

#Region "CONSTRUCTOR"

    Public ReadOnly Property ConvertedRowCounter As Integer
        Get
            Return m_ConvertedRowCounter
        End Get
    End Property

    Public ReadOnly Property TotalRowCounter As Integer
        Get
            Return m_TotalRowCounter
        End Get
    End Property

    Public ReadOnly Property ConvertedValueCounter As Integer
        Get
            Return m_ConvertedValueCounter
        End Get
    End Property

    Public ReadOnly Property AttachmentCounter As Integer
        Get
            Return m_AttachmentCounter
        End Get
    End Property

    Public Sub New(ByVal getImageUrl As String, ByVal hmlPropertyNames As IEnumerable(Of String),
                   ByVal tableName As String, ByVal boid As Long)
        ' A new GUID as the folder name gives each converter instance its own image folder.
        m_ConversionImagePath = System.IO.Path.Combine(Portal.TempPath, Guid.NewGuid().ToString)
        m_GetImageUrl = getImageUrl
        m_HtmlPropertyNames = hmlPropertyNames
        m_TableName = tableName
        ' ID and BOID column names come from the table's configuration and are used in every query
        ' built below.
        m_IDColumnName = Portal.ConfigurationInfo.GetTableInfo(tableName).IDColumn
        m_BOIDColumnName = Portal.ConfigurationInfo.GetTableInfo(tableName).BOIDColumn
        m_Boid = boid
    End Sub

#End Region

#Region "METHODS"

    ''' <summary>
    ''' Two queries are needed because LoadItemTable takes a single condition. The HashSet counts a
    ''' row only once if it matches both; for example, a row with one RTF column and one bw2html
    ''' column is returned by both queries but is converted once.
    ''' </summary>
    Public Sub Convert()
        Dim table = LoadItemTable("LIKE '{\rtf%'")
        Portal.Trace.Log($"Found [{table.RowCount}] rows in table [{m_TableName}] with boid [{m_Boid}] with rtf formatting.", Me)
        Dim itemIds As New HashSet(Of Long)
        For I = 0 To table.RowCount - 1
            ' Column 0 is the ID column, the only column LoadItemTable selects.
            itemIds.Add(CLng(table.GetValue(I, 0)))
        Next

        table = LoadItemTable("LIKE '<bw2html%'")
        Portal.Trace.Log($"Found [{table.RowCount}] rows in table [{m_TableName}] with boid [{m_Boid}] with bw2html formatting.", Me)
        For I = 0 To table.RowCount - 1
            itemIds.Add(CLng(table.GetValue(I, 0)))
        Next
        ' Set before conversion starts, so handlers of ProgressChanged can already read the total.
        m_TotalRowCounter = itemIds.Count

        Portal.Trace.Log($"Found [{itemIds.Count}] rows in table [{m_TableName}] with boid [{m_Boid}] with bw2html or rtf formatting.", Me)
        Convert(itemIds.ToList)
    End Sub

    ''' <summary>
    ''' Builds "SELECT id FROM table WHERE boid = n AND (A cond OR B cond ...)", with one term per
    ''' configured property. For example, properties A and B with "LIKE '{\rtf%'" give "(A LIKE
    ''' '{\rtf%' OR B LIKE '{\rtf%')".
    ''' </summary>
    Protected Function LoadItemTable(ByVal propertySqlCondition As String) As OblaTec.BW2Browser.Tools.Table
        Dim result As OblaTec.BW2Browser.Tools.Table = Nothing

        Dim sb As New StringBuilder()
        sb.Append("SELECT ").Append(m_IDColumnName).Append(" FROM ").AppendLine(m_TableName)
        sb.Append("WHERE ").Append(m_BOIDColumnName).AppendLine(" = ").Append(m_Boid).AppendLine(" AND (")
        ' False until the first name is written, so " OR " goes only between names, never before
        ' the first.
        Dim isFirstColumn As Boolean = False
        For Each propertyName As String In m_HtmlPropertyNames
            If isFirstColumn Then
                sb.Append(" OR ")
            Else
                isFirstColumn = True
            End If
            sb.Append(propertyName).Append(" ").AppendLine(propertySqlCondition)
        Next
        sb.AppendLine(")")

        Using dbs As DBScript = Portal.CreateDBScript()
            dbs.AddCommandTimeout(600000)
            dbs.Timeout = 600000
            dbs.AddSelect("itemstomigrate", sb.ToString())
            result = dbs.Execute.GetTable("itemstomigrate")
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Walks the list in windows of m_BatchSize and shrinks the last window to what remains. For
    ''' example, with 23 IDs and batch size 10, the windows are 0–9, 10–19 and 20–22, where
    ''' batchItemCount becomes 3. Each window is committed on its own. A failed window is logged and
    ''' skipped, so the windows before it stay converted.
    ''' </summary>
    Public Sub Convert(ByVal itemIds As IList(Of Long))
        Dim batchIndex As Integer = 0
        Dim batchItemCount = m_BatchSize
        While batchIndex < itemIds.Count
            If batchItemCount > itemIds.Count - batchIndex Then
                batchItemCount = itemIds.Count - batchIndex
            End If
            Dim currentItemId As Long = 0
            ' Snapshots taken because a failed batch never executes its script, so whatever the
            ' batch added to these counters must be taken back.
            Dim attachmentCounterBefore As Integer = m_AttachmentCounter
            Dim convertedValueCounterBefore As Integer = m_ConvertedValueCounter
            Try
                Using dbs As DBScript = OblaTec.BW2Browser.Portal.CurrentInstance.CreateDBScript()
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.AddCommandTimeout(3000000)
                    dbs.Timeout = 3000000
                    Dim itemList As New List(Of Long)
                    For index As Integer = batchIndex To batchIndex + batchItemCount - 1
                        itemList.Add(itemIds(index))
                        ' Fires at every index that is a multiple of 10 except 0. With the default
                        ' batch size of 10, that is the first item of each batch after the first.
                        If (index Mod 10 = 0) AndAlso index > 0 Then
                            RaiseEvent ProgressChanged(Me, New Nortavex.ProgressEventArgs(index, itemIds.Count - 1,
                                                $"Converting rtf to html for row [{index}]. [{m_ConvertedValueCounter}] rtf strings processed, [{m_AttachmentCounter}] inline images converted into attachments so far."))
                        End If
                    Next

                    Dim sql As New StringBuilder
                    sql.Append("SELECT ").Append(m_IDColumnName)
                    For Each propertyName In m_HtmlPropertyNames
                        sql.Append(", ").Append(propertyName)
                    Next
                    sql.Append(" FROM ").Append(m_TableName).Append(" WHERE ").Append(m_IDColumnName).Append(" IN (")
                    sql.Append(String.Join(", ", itemList))
                    sql.Append(")")

                    ' Current values are read by a separate query outside the transaction, limited
                    ' to this window's IDs.
                    Dim table = Portal.GetTable(sql.ToString())
                    For I = 0 To table.RowCount - 1
                        currentItemId = CLng(table.GetValue(I, 0))
                        ConvertPropertiesToDBScript(dbs, currentItemId, m_Boid,
                                                    Function(propertyName)
                                                        Return CStr(table.GetValue(I, propertyName))
                                                    End Function)
                    Next
                    ' Runs all backups, updates and attachment inserts of the batch together,
                    ' inside the transaction opened above.
                    dbs.Execute()
                End Using
                ' Adds the number of IDs in the window, even if the query returned fewer rows.
                m_ConvertedRowCounter += batchItemCount
            Catch ex As Exception
                m_AttachmentCounter = attachmentCounterBefore
                m_ConvertedValueCounter = convertedValueCounterBefore
                ' currentItemId names the last row started, or 0 if the failure came before any
                ' row was read.
                Portal.Trace.Log(ex, $"Conversion step failed. Some of the properties of item [{currentItemId}] have not been converted. Trying the next step....", Me)
            End Try
            batchIndex += batchItemCount
        End While
        Portal.Trace.Log($"Conversion rtf to html completed. Processed [{m_ConvertedRowCounter}] from [{itemIds.Count}] rows, [{m_ConvertedValueCounter}] rtf strings, [{m_AttachmentCounter}] inline images converted into attachments.", Me)
    End Sub

    ''' <summary>
    ''' Any file found in the folder after the columns are converted becomes an attachment of this
    ''' item, named by the file name without its extension. The Finally block removes the folder
    ''' even on failure, so the next row starts with an empty folder and never picks up this row's
    ''' images.
    ''' </summary>
    Private Sub ConvertPropertiesToDBScript(ByVal dbs As DBScript, ByVal itemId As Long, ByVal itemBoid As Long,
                                            ByVal propertyGettter As Func(Of String, String))
        IO.Directory.CreateDirectory(ConversionImagePath)
        Try
            For Each propertyName As String In m_HtmlPropertyNames
                Dim propertyValue As String = propertyGettter(propertyName)
                ConvertPropertyToDBScript(dbs, itemId, itemBoid, propertyName, propertyValue)
            Next

            Dim documentService = Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing)

            For Each fileName As String In System.IO.Directory.EnumerateFiles(ConversionImagePath, "*", System.IO.SearchOption.AllDirectories)
                Dim imageName As String = System.IO.Path.GetFileNameWithoutExtension(fileName)
                documentService.CreateAttachment(dbs, itemId, imageName, IO.File.ReadAllBytes(fileName),
                                                 IO.Path.GetExtension(fileName), 0L, True)
                m_AttachmentCounter += 1
            Next
        Finally
            System.IO.Directory.Delete(ConversionImagePath, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only RTF or bw2html values are changed and counted; other values are left as they are. The
    ''' original text is queued into terpFormattedTextsBackups ahead of the update, in the same
    ''' script.
    ''' </summary>
    Private Sub ConvertPropertyToDBScript(ByVal dbs As DBScript, ByVal itemId As Long, ByVal itemBoid As Long,
                                          ByVal propertyName As String, ByVal propertyValue As String)
        If Nortavex.Controls.FormattedTextConverter.IsRtf(propertyValue) OrElse Nortavex.Controls.FormattedTextConverter.IsBW2Html(propertyValue) Then
            dbs.AddSQL("INSERT INTO terpFormattedTextsBackups (FormattedTextBackup_Item_ID, " &
                       "FormattedTextBackup_Item_BOID, FormattedTextBackup_ColumnName, FormattedTextBackup_Text) " &
                       "VALUES (@1, @2, @3, @4)", itemId, itemBoid, propertyName, propertyValue)
            propertyValue = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(propertyValue, ConversionImagePath, True)
            ' Rewrites src="Temp_files\name.ext" as src="../{m_GetImageUrl}/name". For example,
            ' src="Temp_files\img1.png" with m_GetImageUrl "GetImage" becomes
            ' src="../GetImage/img1". Dropping the extension matches the attachment name taken
            ' from GetFileNameWithoutExtension.
            propertyValue = Text.RegularExpressions.Regex.Replace(propertyValue, $"src=""({ImageTempFilesFolderName}\\)(.+?)((\..+?"")|"")",
                                                                  $"src=""../{m_GetImageUrl}/$2""")
            ' The item ID is written into the statement; the converted HTML is passed as parameter
            ' @1.
            dbs.AddSQL("UPDATE " & m_TableName & " SET " & propertyName & " = @1" &
                       " WHERE " & m_IDColumnName & " = " & itemId, propertyValue)
            m_ConvertedValueCounter += 1
        End If
    End Sub

#End Region

End Class

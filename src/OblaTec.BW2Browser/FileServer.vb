Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

''' <summary>
''' Moves document file content between local files and database tables. Downloads read a blob in
''' slices and append each slice to a file. Uploads push slices into the terpDocumentsDataUpload
''' staging table, and on the final slice they promote the assembled data into terpDocumentsData.
''' The slice size is re-chosen after each transfer from the measured bytes per second, between
''' 131072 bytes and MaxFilePartLength, and MultiMessageProgress is raised as data moves. Most write
''' operations either append their statements to a caller's DBScript, so they run when the caller
''' executes it, or build, execute and dispose their own script. Two registry flags and an extension
''' set loaded in the constructor decide whether a stored row gets a filter type or NULL.
''' </summary>
Public Class FileServer

    ''' <summary>
    ''' Supplies registry lookups, DB script creation, SQL helpers and trace logging to every method
    ''' here.
    ''' </summary>
    Private m_Portal As Portal

    ''' <summary>
    ''' Each timeout is used twice: once as a per-command timeout, and once added on top of the
    ''' script's existing overall Timeout. Uploads, copies and version creation use the 5-minute
    ''' value.
    ''' </summary>
    Private Const PutDbFileActionTimeout As Integer = 300000 '5 min
    Private Const DeleteDbFileActionTimeout As Integer = 60000 '1 min

    ''' <summary>
    ''' Holds lowercase, dot-prefixed extensions such as ".bin". It always contains ".bin", and it
    ''' is filled only by the constructor.
    ''' </summary>
    Private m_NotIndexedFileExtensions As HashSet(Of String)
    ''' <summary>
    ''' Returns True (filter type stored as NULL) when indexing is off for this kind of document,
    ''' when the extension is blank, when it is longer than 20 characters after normalising, or when
    ''' it is in the not-indexed set. For example, " PDF" becomes ".pdf" and is then looked up.
    ''' </summary>
    Private Function IsContentIndexingSuppressed(fileExtension As String, isAttachment As Boolean) As Boolean
        If IsContentIndexingSuppressed(isAttachment) Then
            Return True
        Else
            Try
                ' Besides the blank rule, this check also keeps fileExtension(0) below from
                ' indexing an empty string.
                If String.IsNullOrWhiteSpace(fileExtension) Then Return True
                fileExtension = fileExtension.Trim().ToLower(Globalization.CultureInfo.InvariantCulture)
                ' Adds the dot the set entries carry, so "pdf" and ".pdf" match the same entry.
                If fileExtension(0) <> "."c Then fileExtension = "." & fileExtension
                If fileExtension.Length > 20 Then Return True
                Return m_NotIndexedFileExtensions.Contains(fileExtension)
            Catch ex As Exception
                ' Any exception is logged and falls through to False, so the type is then written
                ' as the filter type.
                m_Portal.Trace.Log(ex, "Failed to compare file extension with the list of not indexed extensions", Me)
            End Try
            Return False
        End If
    End Function

    ''' <summary>
    ''' The attachment flag picks one of two registry booleans. Indexing is suppressed when the
    ''' chosen entry is not true. This overload ignores the extension list and is the only check
    ''' used by copying.
    ''' </summary>
    Private Function IsContentIndexingSuppressed(isAttachment As Boolean) As Boolean
        If isAttachment Then
            Return Not m_Portal.RegistryEntryBoolean("5abbfa97-bd41-40f6-878c-8aa26edbe0cb")
        Else
            Return Not m_Portal.RegistryEntryBoolean("9e260daa-2530-4c12-89ec-645f8f388bea")
        End If
    End Function

    Public Sub New(portal As Portal)
        Me.m_Portal = portal
        m_NotIndexedFileExtensions = New HashSet(Of String)
        m_NotIndexedFileExtensions.Add(".bin")
        Try
            ' The entry is a free-form list. For example, "pdf; .DOCX" plus a newline and "zip"
            ' yields ".pdf", ".docx" and ".zip". Repeated entries collapse because the set is a
            ' HashSet.
            Dim extListStr As String = portal.RegistryEntry("fdf25b00-d717-42d9-82fb-dcbcf3d59e29")
            If Not String.IsNullOrEmpty(extListStr) Then
                ' Lowercasing happens before splitting with the invariant culture, matching the
                ' normalisation in IsContentIndexingSuppressed, so lookups ignore case.
                Dim lines() As String = extListStr.ToLower(Globalization.CultureInfo.InvariantCulture).Split(New String() {",", ";", vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To lines.Length - 1
                    Dim ext As String = lines(i).Trim()
                    ' Entries made only of spaces become empty after Trim and are skipped, which
                    ' also protects ext(0).
                    If String.IsNullOrEmpty(ext) = False Then
                        If ext(0) <> "."c Then ext = "." & ext
                        m_NotIndexedFileExtensions.Add(ext)
                    End If
                Next
            End If
        Catch ex As Exception
            ' On failure the set keeps ".bin" plus any extensions already added, and construction
            ' still completes.
            portal.Trace.Log(ex, "Initialization of non index file extensions list has failed")
        End Try
    End Sub
    ''' <summary>
    ''' The default is 16465920 bytes, about 15.7 MiB. This is the largest slice any adaptive
    ''' transfer or version download asks for.
    ''' </summary>
    Private m_MaxFilePartLength As Integer = 16465920 'in bytes, not bits

    Public Property MaxFilePartLength As Integer
        Get
            Return m_MaxFilePartLength
        End Get
        Set(value As Integer)
            m_MaxFilePartLength = value
        End Set
    End Property

    ''' <summary>
    ''' offset is the number of bytes transferred so far and len is the total size. Both download
    ''' and upload raise this after every slice, starting with an initial report.
    ''' </summary>
    Public Delegate Sub MultiMessageProgressEventHandler(ByVal offset As Long, ByVal len As Long)

    Public Event MultiMessageProgress As MultiMessageProgressEventHandler

    'Document data in the DB
    Private Function GetDBDataPart(documentGUID As String, Offset As Integer, Length As Integer, ByRef TotalLength As Integer) As Byte()
        ' An empty GUID returns Nothing without touching the database. Otherwise SUBSTRING
        ' (1-based, hence Offset + 1) reads one slice, and CASE clamps the length to what remains.
        ' For example, with a total of 100, Offset 90 and Length 32, 100 < 122, so 10 bytes are
        ' returned. TotalLength receives the full blob length.
        If documentGUID = "" Then Return Nothing
        ' Allows up to four attempts, each with a fresh script. An IOException on attempts 1 to 3
        ' is swallowed and retried, while on the fourth it propagates to the caller.
        For i As Integer = 1 To 4
            Using dbs As DBScript = m_Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                ' On the Cache product the slice is capped at 32000 bytes before the query is
                ' built. The SQL is otherwise identical in both branches.
                If m_Portal.DBHelper.DBProduct = DBProduct.Cache Then
                    If Length > 32000 Then Length = 32000
                    dbs.AddSelect("data", "SELECT substring(DocumentData_Data," & Offset + 1 & ", " & _
                                  "CASE WHEN DATALENGTH(DocumentData_Data)<" & Offset + Length & " THEN DATALENGTH(DocumentData_Data)-" & Offset & " ELSE " & Length & " END" & _
                                  ") AS Document_BLOB, DATALENGTH(DocumentData_Data) AS L FROM terpDocumentsData " & _
                                  "WHERE DocumentData_Document_Guid=" & CDBStr(documentGUID)
                                  )
                    Try
                        Dim result As ResultSet = dbs.Execute
                        ' CInt means the whole blob length must fit in an Integer, which also
                        ' bounds every offset used by the callers.
                        TotalLength = CInt(result.GetValue("data", "L"))
                        Return CType(result.GetValue("data", "Document_BLOB"), Byte())
                    Catch ex As System.IO.IOException When i < 4
                        Continue For
                    End Try
                Else
                    dbs.AddSelect("data", "SELECT substring(DocumentData_Data," & Offset + 1 & ", " & _
                    "CASE WHEN DATALENGTH(DocumentData_Data)<" & Offset + Length & " THEN DATALENGTH(DocumentData_Data)-" & Offset & " ELSE " & Length & " END" & _
                                  ") AS Document_BLOB, DATALENGTH(DocumentData_Data) AS L FROM terpDocumentsData " & _
                                  "WHERE DocumentData_Document_Guid=" & CDBStr(documentGUID)
                                  )
                    Try
                        Dim result As ResultSet = dbs.Execute
                        TotalLength = CInt(result.GetValue("data", "L"))
                        Return CType(result.GetValue("data", "Document_BLOB"), Byte())
                    Catch ex As System.IO.IOException When i < 4
                        Continue For
                    End Try
                End If
            End Using
        Next
        Return Nothing
    End Function

    Public Sub GetDBFile(documentGUID As String, localPath As String)
        '==============!!!!!!!!!!!!!
        'localPath - полный путь включая имя файла
        '==============!!!!!!!!!!!!!!

        If documentGUID = "" Then Throw New System.IO.FileNotFoundException("Empty Document_Guid", localPath)
        ' SourceLength is set only by the first read and stays the loop's end condition. Later
        ' reads return their own total into a discarded local.
        Dim SourceLength As Integer
        Dim MLength As Integer = Me.MaxFilePartLength
        ' 131072 bytes (128 KiB) is both the size of the first probe slice and the floor for every
        ' later slice.
        Dim expectedSpeed As Integer = 131072

        Dim start As DateTime = DateTime.Now
        Dim readBuffer As Byte()
        readBuffer = Me.GetDBDataPart(documentGUID, 0, expectedSpeed, SourceLength)

        ' A missing document only surfaces as Nothing from GetDBDataPart, so this check comes
        ' before the local file is created.
        If readBuffer Is Nothing Then
            Throw New System.IO.FileNotFoundException("File not found in DB", localPath)
        End If
        Dim stopTime As DateTime = DateTime.Now
        ' Equal timestamps mean the read finished below clock resolution, so the speed cannot be
        ' computed and the largest slice is used.
        If start = stopTime Then
            MLength = Me.MaxFilePartLength
        Else
            ' The speed is bytes per second of the last read. For example, 524288 B/s lies between
            ' the bounds, so MLength halves from 16465920 while the speed is below half of it,
            ' stopping at 1029120. That is the largest halving no more than about two seconds'
            ' worth of data.
            Dim CurrentSpeed As Integer = CInt(readBuffer.Length / (stopTime.Subtract(start)).TotalSeconds)
            If CurrentSpeed <= expectedSpeed Then
                MLength = expectedSpeed
            ElseIf CurrentSpeed >= Me.MaxFilePartLength Then
                MLength = Me.MaxFilePartLength
            Else
                MLength = Me.MaxFilePartLength
                Do While CurrentSpeed < (MLength \ 2)
                    MLength = (MLength \ 2)
                Loop
            End If
        End If

        ' File.Create overwrites any existing file at localPath. The stream is closed in Finally
        ' even when a later slice fails, which can leave a partial file.
        Dim TheFileStream As System.IO.FileStream = System.IO.File.Create(localPath)
        Try
            If Not (readBuffer Is Nothing) Then
                TheFileStream.Write(readBuffer, 0, readBuffer.Length)
                Dim offset As Integer
                offset = readBuffer.Length
                RaiseEvent MultiMessageProgress(offset, SourceLength)
                ' Each pass asks for MLength bytes at the current offset, re-measures the speed
                ' and resizes the next request.
                Do While (offset < SourceLength)
                    Dim len As Integer = 0
                    start = DateTime.Now
                    readBuffer = Me.GetDBDataPart(documentGUID, offset, MLength, len)
                    ' A slice that comes back as Nothing mid-transfer aborts the download rather
                    ' than writing a truncated file silently.
                    If readBuffer Is Nothing Then Throw New BW2Exception("invalid file")
                    stopTime = DateTime.Now
                    If start = stopTime Then
                        MLength = Me.MaxFilePartLength
                    Else
                        Dim CurrentSpeed As Integer = CInt(readBuffer.Length / (stopTime.Subtract(start)).TotalSeconds)
                        If CurrentSpeed <= expectedSpeed Then
                            MLength = expectedSpeed
                        ElseIf CurrentSpeed >= Me.MaxFilePartLength Then
                            MLength = Me.MaxFilePartLength
                        Else
                            MLength = Me.MaxFilePartLength
                            Do While CurrentSpeed < (MLength \ 2)
                                MLength = (MLength \ 2)
                            Loop
                        End If

                    End If

                    TheFileStream.Write(readBuffer, 0, readBuffer.Length)
                    offset += readBuffer.Length
                    ' A zero-length slice would never advance offset, so the loop would not end.
                    ' Writing and adding zero bytes first changes nothing.
                    If (readBuffer.Length = 0) Then Throw New BW2Exception("invalid file")
                    RaiseEvent MultiMessageProgress(offset, SourceLength)
                Loop
            End If
        Finally
            TheFileStream.Close()
        End Try
    End Sub

    Public Sub PutDBFile(documentGUID As String, type As String, localPath As String, IsAttachment As Boolean, Optional toDBS As DBScript = Nothing)
        '=======!!!!!
        '	localPath - полный путь включая имя файла
        ' 	documentGuid - GUID документа
        '	type - расширение файла
        If String.IsNullOrEmpty(documentGUID) Then Throw New ArgumentException("documentGUID")
        ' localPath must be the full file path, and the file must exist, because its length is
        ' read before anything is sent.
        Dim theFile As New System.IO.FileInfo(localPath)
        Dim MLength As Integer = Me.MaxFilePartLength
        Dim expectedSpeed As Integer = 131072
        ' Files of at most 131072 bytes are read whole and sent as one final part. Larger files go
        ' in slices, starting at MaxFilePartLength.
        If theFile.Length > expectedSpeed Then
            Dim theFileStream As System.IO.FileStream = theFile.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim CurrentSpeed As Integer
            Try
                RaiseEvent MultiMessageProgress(0, theFile.Length)
                Dim StartCount As Long = 0
                Dim start As DateTime
                Dim stopTime As DateTime
                Do While (StartCount < (theFile.Length))
                    ' Trims the last slice to the remaining bytes. For example, a 20,000,000-byte
                    ' file is sent as 16465920 bytes and then 3534080 bytes, given fast enough
                    ' timing.
                    If StartCount + MLength > theFile.Length Then
                        MLength = CInt(theFile.Length - StartCount)
                    End If
                    Dim readBuffer() As Byte = New Byte(MLength - 1) {}
                    Dim ReadByteCount As Integer
                    ReadByteCount = theFileStream.Read(readBuffer, 0, readBuffer.Length)
                    ' Timing starts after the local read, so only the database upload is measured.
                    start = DateTime.Now
                    If (ReadByteCount < readBuffer.Length) Then
                        ' Shrinks the buffer to the bytes actually read, so no trailing zeros are
                        ' uploaded.
                        ReDim Preserve readBuffer(ReadByteCount - 1)
                    End If

                    ' The full file length is passed as the total, so PutDBFilePart can recognise
                    ' the slice that reaches the end and promote the staged data.
                    PutDBFilePart(documentGUID, type, StartCount, theFile.Length, readBuffer, IsAttachment, toDBS)
                    ' StartCount advances by the bytes read, not by the requested MLength, keeping
                    ' the offsets contiguous.
                    StartCount += ReadByteCount
                    stopTime = DateTime.Now
                    If start = stopTime Then
                        MLength = Me.MaxFilePartLength
                    Else
                        CurrentSpeed = CInt(readBuffer.Length / (stopTime.Subtract(start)).TotalSeconds)
                        If CurrentSpeed <= expectedSpeed Then
                            MLength = expectedSpeed
                        ElseIf CurrentSpeed >= Me.MaxFilePartLength Then
                            MLength = Me.MaxFilePartLength
                        Else
                            MLength = Me.MaxFilePartLength
                            Do While CurrentSpeed < (MLength \ 2)
                                MLength = (MLength \ 2)
                            Loop
                        End If

                    End If
                    RaiseEvent MultiMessageProgress(StartCount, theFile.Length)
                Loop
            Finally
                theFileStream.Close()
            End Try
        Else
            ' The whole small file is read with a single Read call into a buffer sized to the
            ' file.
            Dim theFileStream As System.IO.FileStream = theFile.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim readBuffer() As Byte = New Byte(CInt(theFileStream.Length) - 1) {}
            Try
                theFileStream.Read(readBuffer, 0, readBuffer.Length)
            Finally
                theFileStream.Close()
            End Try
            ' With offset 0 and length equal to the buffer length, this single call is also the
            ' final part, so promotion happens in it.
            PutDBFilePart(documentGUID, type, 0, readBuffer.Length, readBuffer, IsAttachment, toDBS)
        End If
    End Sub

    ' Document data in the DB ....
    Public Function GetDBFilePart(documentGUID As String, offset As Integer, maxlength As Integer) As Byte()
        ' Reads one slice under the same rules as downloads, including the empty-GUID Nothing
        ' result and the Cache cap of 32000 bytes. The total length is discarded.
        Dim len As Integer
        Return Me.GetDBDataPart(documentGUID, offset, maxlength, len)
    End Function

    Public Function GetDBFileLength(documentGUID As String) As Long
        If (documentGUID = "") Then
            ' An empty GUID reports length 0 without a query.
            Return 0
        Else
            Return CLng(m_Portal.GetSQLValue("SELECT DATALENGTH(DocumentData_Data) AS L FROM terpDocumentsData " & _
                            "WHERE DocumentData_Document_Guid=" & CDBStr(documentGUID)))
        End If
    End Function

    Public Sub PutDBFilePart(documentGUID As String, type As String, offset As Long, length As Long, b As Byte(), IsAttachment As Boolean, Optional toDBS As Database.DBScript = Nothing)
        ' The GUID is also parsed with New Guid below, so a non-GUID string fails with a
        ' FormatException before any database work.
        If String.IsNullOrEmpty(documentGUID) Then Throw New ArgumentException("documentGUID")
        ' With a caller script, each slice is uploaded and committed right away in its own script,
        ' but promotion is only appended to toDBS and runs when the caller executes it. Without
        ' one, the upload and, for the final slice, promotion execute together.
        If toDBS IsNot Nothing Then
            For i As Integer = 1 To 4
                Using dbs As Database.DBScript = m_Portal.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.AutomaticCacheUpdate = False
                    Dim par As New List(Of KeyValuePair(Of String, Object))
                    par.Add(New KeyValuePair(Of String, Object)("Data", b))
                    par.Add(New KeyValuePair(Of String, Object)("GUID", New System.Guid(documentGUID)))
                    par.Add(New KeyValuePair(Of String, Object)("Offset", offset))
                    par.Add(New KeyValuePair(Of String, Object)("Length", b.Length))
                    ' The stored procedure receives the slice bytes, the document GUID as a Guid,
                    ' the slice's offset in the whole file and the slice length.
                    dbs.AddProcedureCall("filepart", "BW2_Varbinary_DocumentsDataUpload_Data", par)
                    ' Refreshes the staging row's date on every slice, not only on the last.
                    dbs.AddSQL("UPDATE terpDocumentsDataUpload SET DocumentDataUpload_Date=getdate() WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
                    dbs.AddCommandTimeout(PutDbFileActionTimeout)
                    dbs.Timeout = dbs.Timeout + PutDbFileActionTimeout
                    Try
                        dbs.Execute()
                        ' Success leaves the retry loop. An IOException is retried up to three
                        ' times, and the fourth propagates.
                        Exit For
                    Catch ex As System.IO.IOException When i < 4
                        Continue For
                    End Try
                End Using
            Next
            ' A slice is final when offset plus its length reaches or passes the declared total.
            ' For example, with a length of 20,000,000 and offset 16465920, a 3534080-byte slice
            ' gives exactly 20,000,000, so promotion is added.
            If offset + b.Length >= length Then
                toDBS.AddCommandTimeout(PutDbFileActionTimeout)
                toDBS.Timeout = toDBS.Timeout + PutDbFileActionTimeout
                ' Updates an existing data row from staging, or otherwise inserts one. The filter
                ' type is NULL when suppressed, or else the type string bound as parameter @1.
                toDBS.AddIf(DBCondition.NonEmpty, "SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE DocumentData_Document_Guid='" & documentGUID & "'")
                toDBS.AddSQL("UPDATE terpDocumentsData SET DocumentData_Data=DocumentDataUpload_Data, DocumentData_Date=getdate() FROM terpDocumentsData INNER JOIN terpDocumentsDataUpload ON DocumentData_Document_Guid=DocumentDataUpload_Document_Guid WHERE DocumentData_Document_Guid='" & documentGUID & "'")
                toDBS.AddElse()
                If IsContentIndexingSuppressed(type, IsAttachment) Then
                    toDBS.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) SELECT DocumentDataUpload_Data,DocumentDataUpload_Document_Guid, getdate(), NULL FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
                Else
                    toDBS.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) SELECT DocumentDataUpload_Data,DocumentDataUpload_Document_Guid, getdate(), @1  FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'", type)
                End If

                toDBS.AddEndIf()
                ' Removes the staging row after promotion, so the next upload of this document
                ' starts from an empty staging entry.
                toDBS.AddSQL("DELETE FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
            End If
        Else
            For i As Integer = 1 To 4
                Using dbs As Database.DBScript = Me.m_Portal.CreateDBScript
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.AutomaticCacheUpdate = False
                    Dim par As New List(Of KeyValuePair(Of String, Object))
                    par.Add(New KeyValuePair(Of String, Object)("Data", b))
                    par.Add(New KeyValuePair(Of String, Object)("GUID", New System.Guid(documentGUID)))
                    par.Add(New KeyValuePair(Of String, Object)("Offset", offset))
                    par.Add(New KeyValuePair(Of String, Object)("Length", b.Length))
                    dbs.AddProcedureCall("filepart", "BW2_Varbinary_DocumentsDataUpload_Data", par)
                    dbs.AddSQL("UPDATE terpDocumentsDataUpload SET DocumentDataUpload_Date=getdate() WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
                    dbs.AddCommandTimeout(PutDbFileActionTimeout)
                    dbs.Timeout = dbs.Timeout + PutDbFileActionTimeout
                    ' Here promotion sits inside the retried script, so a retry re-runs the slice
                    ' upload and the promotion together.
                    If offset + b.Length >= length Then
                        dbs.AddIf(DBCondition.NonEmpty, "SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE DocumentData_Document_Guid='" & documentGUID & "'")
                        dbs.AddSQL("UPDATE terpDocumentsData SET DocumentData_Data=DocumentDataUpload_Data, DocumentData_Date=getdate() FROM terpDocumentsData INNER JOIN terpDocumentsDataUpload ON DocumentData_Document_Guid=DocumentDataUpload_Document_Guid WHERE DocumentData_Document_Guid='" & documentGUID & "'")
                        dbs.AddElse()
                        If IsContentIndexingSuppressed(type, IsAttachment) Then
                            dbs.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) SELECT DocumentDataUpload_Data,DocumentDataUpload_Document_Guid, getdate(), NULL FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
                        Else
                            dbs.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) SELECT DocumentDataUpload_Data,DocumentDataUpload_Document_Guid, getdate(), @1  FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'", type)
                        End If

                        dbs.AddEndIf()
                        dbs.AddSQL("DELETE FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid='" & documentGUID & "'")
                    End If
                    Try
                        dbs.Execute()
                        Exit For
                    Catch ex As System.IO.IOException When i < 4
                        Continue For
                    End Try
                End Using
            Next
        End If
    End Sub

    Public Sub DeleteDBFile(documentGuid As String, Optional toDBS As Database.DBScript = Nothing)
        ' Deleting removes both the stored data and any staging row for the GUID. With toDBS the
        ' statements are only appended, not executed.
        If String.IsNullOrEmpty(documentGuid) Then Throw New ArgumentException("documentGuid")
        If toDBS IsNot Nothing Then
            AddDeleteDBFileToDbsript(documentGuid, toDBS)
        Else
            Using dbs As Database.DBScript = m_Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                AddDeleteDBFileToDbsript(documentGuid, dbs)
                dbs.Execute()
            End Using
        End If
    End Sub

    Private Sub AddDeleteDBFileToDbsript(documentGuid As String, dbs As Database.DBScript)
        ' The delete paths use the 1-minute timeout, added to both the command and the overall
        ' script timeout.
        dbs.AddCommandTimeout(DeleteDbFileActionTimeout)
        dbs.Timeout = dbs.Timeout + DeleteDbFileActionTimeout
        dbs.AddSQL("DELETE FROM terpDocumentsData WHERE DocumentData_Document_Guid=" & CDBStr(documentGuid))
        dbs.AddSQL("DELETE FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid=" & CDBStr(documentGuid))
    End Sub

    Public Function IndexQueryFreeTextDB(text As String) As String()
        ' The text goes into a full-text CONTAINS predicate as a string literal, with single
        ' quotes doubled so it stays inside the literal.
        Dim resultTable As Table = m_Portal.GetTableNoCacheUpdate("SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE CONTAINS(DocumentData_Data,'" & Replace(text, "'", "''") & "')")
        ' An empty result gives result(-1), which is a zero-length array rather than Nothing.
        Dim result(resultTable.RowCount - 1) As String
        For i As Integer = 0 To resultTable.RowCount - 1
            result(i) = CStr(resultTable.GetValue(i, 0))
        Next
        Return result
    End Function

    '''<param name="toDBS">If blank, we will use a new separate transaction</param>
    Public Sub CopyDBFile(fromDocumentGuid As String, toDocumentGuid As String, IsAttachment As Boolean, Optional toDBS As DBScript = Nothing)
        ' Both GUIDs are required. Without toDBS the copy runs in its own committed script, and
        ' with it the statements wait for the caller's Execute.
        If String.IsNullOrEmpty(fromDocumentGuid) Then Throw New ArgumentException("fromDocumentGuid")
        If String.IsNullOrEmpty(toDocumentGuid) Then Throw New ArgumentException("toDocumentGuid")
        If toDBS IsNot Nothing Then
            AddCopyDBFileToDbScript(fromDocumentGuid, toDocumentGuid, IsAttachment, toDBS)
        Else
            Using dbs As Database.DBScript = Me.m_Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                AddCopyDBFileToDbScript(fromDocumentGuid, toDocumentGuid, IsAttachment, dbs)
                dbs.Execute()
            End Using
        End If
    End Sub

    Private Sub AddCopyDBFileToDbScript(fromDocumentGuid As String, toDocumentGuid As String, IsAttachment As Boolean, dbs As Database.DBScript)
        dbs.AddCommandTimeout(PutDbFileActionTimeout)
        dbs.Timeout = dbs.Timeout + PutDbFileActionTimeout
        ' If the target already has a data row it is overwritten from the source, aliased dd1.
        ' Otherwise a new row is inserted by selecting the source row under the target GUID. The
        ' inner joins to terpDocuments mean nothing is written when the joined document row is
        ' missing.
        dbs.AddIf(DBCondition.NonEmpty, "SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE DocumentData_Document_Guid=" & CDBStr(toDocumentGuid))
        ' Only the attachment flag decides suppression here, not the extension list. The
        ' non-suppressed branches take the first 20 characters of the source document's
        ' Document_Type as the filter type.
        If IsContentIndexingSuppressed(IsAttachment) Then
            dbs.AddSQL("UPDATE terpDocumentsData SET DocumentData_Data=dd1.DocumentData_Data, DocumentData_FilterType=NULL, DocumentData_Date=getdate() " &
                       "FROM terpDocumentsData " &
                       "INNER JOIN terpDocumentsData dd1 ON dd1.DocumentData_Document_Guid=" & CDBStr(fromDocumentGuid) & " AND terpDocumentsData.DocumentData_Document_Guid=" & CDBStr(toDocumentGuid) & " " &
                       "INNER JOIN [terpDocuments] ON [Document_GUID]=[DocumentData_Document_Guid]")
        Else
            dbs.AddSQL("UPDATE terpDocumentsData SET DocumentData_Data=dd1.DocumentData_Data, DocumentData_FilterType=LEFT([Document_Type], 20), DocumentData_Date=getdate() " &
                       "FROM terpDocumentsData " &
                       "INNER JOIN terpDocumentsData dd1 ON dd1.DocumentData_Document_Guid=" & CDBStr(fromDocumentGuid) & " AND terpDocumentsData.DocumentData_Document_Guid=" & CDBStr(toDocumentGuid) & " " &
                       "INNER JOIN [terpDocuments] ON [Document_GUID]=dd1.[DocumentData_Document_Guid]")
        End If

        dbs.AddElse()
        If IsContentIndexingSuppressed(IsAttachment) Then
            dbs.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) " &
                       "SELECT DocumentData_Data," & CDBStr(toDocumentGuid) & ", getdate(), NULL " &
                       "FROM terpDocumentsData " &
                       "INNER JOIN [terpDocuments] ON [Document_GUID]=[DocumentData_Document_Guid] " &
                       "WHERE DocumentData_Document_Guid=" & CDBStr(fromDocumentGuid))
        Else
            dbs.AddSQL("INSERT INTO terpDocumentsData (DocumentData_Data, DocumentData_Document_Guid, DocumentData_Date, DocumentData_FilterType) " &
                       "SELECT DocumentData_Data," & CDBStr(toDocumentGuid) & ", getdate(), LEFT(Document_Type, 20) " &
                       "FROM terpDocumentsData " &
                       "INNER JOIN [terpDocuments] ON [Document_GUID]=[DocumentData_Document_Guid] " &
                       "WHERE DocumentData_Document_Guid=" & CDBStr(fromDocumentGuid))
        End If

        dbs.AddEndIf()
        ' Clears any staging upload pending for the target, so an unfinished upload there is
        ' dropped after the copy.
        dbs.AddSQL("DELETE FROM terpDocumentsDataUpload WHERE DocumentDataUpload_Document_Guid=" & CDBStr(toDocumentGuid))
    End Sub

    Public Function DBFileExists(documentGUID As String) As Boolean
        If String.IsNullOrEmpty(documentGUID) Then Throw New ArgumentException("documentGUID")
        ' True when the lookup yields a non-empty value, meaning a data row exists under that
        ' GUID. An empty GUID throws instead of returning False.
        Return CStr(m_Portal.GetSQLValue("SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE DocumentData_Document_Guid=" & CDBStr(documentGUID))) <> ""
    End Function

    '''<param name="toDBS">If blank, you should use a new separate transaction, otherwise - the specified transaction will be used</param>
    Public Sub CreateDBFileVersion(documentGuid As String, versionGuid As String, Optional toDBS As Database.DBScript = Nothing)
        ' Both GUIDs are required. Without toDBS a separate committed script is used, and
        ' otherwise the statements join the caller's script.
        If String.IsNullOrEmpty(documentGuid) Then Throw New ArgumentException("documentGuid")
        If String.IsNullOrEmpty(versionGuid) Then Throw New ArgumentException("versionGuid")
        If toDBS IsNot Nothing Then
            AddCreateDBFileVersionToDbScript(documentGuid, versionGuid, toDBS)
        Else
            Using dbs As Database.DBScript = Me.m_Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                AddCreateDBFileVersionToDbScript(documentGuid, versionGuid, dbs)
                dbs.Execute()
            End Using
        End If
    End Sub

    Private Sub AddCreateDBFileVersionToDbScript(documentGuid As String, versionGuid As String, dbs As Database.DBScript)
        dbs.AddCommandTimeout(PutDbFileActionTimeout)
        dbs.Timeout = dbs.Timeout + PutDbFileActionTimeout
        ' A numeric documentGuid is treated as a Document_ID. Its GUID is selected into result set
        ' "docguid", and the string is replaced by a reference token to that column for the
        ' statements below.
        If IsNumeric(documentGuid) Then
            dbs.AddSelect("docguid", "SELECT Document_Guid FROM terpDocuments WHERE Document_ID=" & documentGuid)
            documentGuid = "[{ResultSet.docguid.Document_Guid}]"
        End If
        ' The branch is chosen by whether terpDocumentsData has a row under versionGuid. If so,
        ' the version row for versionGuid is updated from the document's current data, and
        ' otherwise a version row is inserted from it.
        dbs.AddIf(DBCondition.NonEmpty, "SELECT DocumentData_Document_Guid FROM terpDocumentsData WHERE DocumentData_Document_Guid=" & CDBStr(versionGuid))
        dbs.AddSQL("UPDATE terpDocumentsVersionsData SET DocumentVersionData_Data=DocumentData_Data, DocumentVersionData_Document_Guid=DocumentData_Document_Guid, DocumentVersionData_Date=getdate() " &
                   "FROM terpDocumentsData " &
                   "WHERE DocumentData_Document_Guid=" & CDBStr(documentGuid) & " AND DocumentVersionData_DocumentVersion_Guid=" & CDBStr(versionGuid))
        dbs.AddElse()
        dbs.AddSQL("INSERT INTO terpDocumentsVersionsData (DocumentVersionData_Data, DocumentVersionData_DocumentVersion_Guid, DocumentVersionData_Document_Guid, DocumentVersionData_Date) " &
                   "SELECT DocumentData_Data," & CDBStr(versionGuid) & "," & CDBStr(documentGuid) & ", getdate() " &
                   "FROM terpDocumentsData " &
                   "WHERE DocumentData_Document_Guid=" & CDBStr(documentGuid))
        dbs.AddEndIf()
    End Sub

    Public Sub DeleteDBFileVersion(versionGuid As String, Optional toDBS As Database.DBScript = Nothing)
        ' Deleting a version removes only its row in terpDocumentsVersionsData and leaves the
        ' current document data untouched.
        If String.IsNullOrEmpty(versionGuid) Then Throw New ArgumentException("versionGuid")
        If toDBS IsNot Nothing Then
            AddDeleteDBFileVersionToDbsript(versionGuid, toDBS)
        Else
            Using dbs As Database.DBScript = Me.m_Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                dbs.AutomaticCacheUpdate = False
                AddDeleteDBFileVersionToDbsript(versionGuid, dbs)
                dbs.Execute()
            End Using
        End If
    End Sub

    Private Sub AddDeleteDBFileVersionToDbsript(versionGuid As String, dbs As Database.DBScript)
        dbs.AddCommandTimeout(DeleteDbFileActionTimeout)
        dbs.Timeout = dbs.Timeout + DeleteDbFileActionTimeout
        dbs.AddSQL("DELETE FROM terpDocumentsVersionsData WHERE DocumentVersionData_DocumentVersion_Guid=" & CDBStr(versionGuid))
    End Sub

    ' Document data in the DB ....
    Private Function GetDBVersionDataPart(versionGUID As String, Offset As Integer, Length As Integer, ByRef TotalLength As Integer) As Byte()
        ' This is the same clamped SUBSTRING read as GetDBDataPart, but with a single attempt, no
        ' Cache cap and no empty-GUID check, so failures propagate directly.
        Using dbs As Database.DBScript = Me.m_Portal.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            dbs.AutomaticCacheUpdate = False
            dbs.AddSelect("data", "SELECT substring(DocumentVersionData_Data," & Offset + 1 & ", " & _
                                  "CASE WHEN DATALENGTH(DocumentVersionData_Data)<" & Offset + Length & " THEN DATALENGTH(DocumentVersionData_Data)-" & Offset & " ELSE " & Length & " END" & _
                                  ") AS Document_BLOB, DATALENGTH(DocumentVersionData_Data) AS L FROM terpDocumentsVersionsData " & _
                                  "WHERE DocumentVersionData_DocumentVersion_Guid=" & CDBStr(versionGUID)
                                  )
            Dim result As Database.ResultSet = dbs.Execute
            TotalLength = CInt(result.GetValue("data", "L"))
            Return CType(result.GetValue("data", "Document_BLOB"), Byte())
        End Using
    End Function

    Public Sub GetDBFileVersion(versionGUID As String, localPath As String)
        '==============!!!!!!!!!!!!!
        'localPath - полный путь включая имя файла
        '==============!!!!!!!!!!!!!!
        If String.IsNullOrEmpty(versionGUID) Then Throw New ArgumentException("versionGUID")
        Dim SourceLength As Integer
        Dim MLength As Integer = Me.MaxFilePartLength
        ' The first slice is fixed at 32000 bytes. Later slices always request MaxFilePartLength,
        ' with no speed measurement.
        Dim FirstPartLength As Integer = 32000
        Dim readBuffer As Byte()
        readBuffer = Me.GetDBVersionDataPart(versionGUID, 0, FirstPartLength, SourceLength)
        If readBuffer Is Nothing Then Throw New System.IO.FileNotFoundException("File version not found in DB", localPath)
        ' File.Create overwrites localPath, and the stream is closed in Finally even if a slice
        ' fails midway.
        Dim TheFileStream As System.IO.FileStream = System.IO.File.Create(localPath)
        Try
            If Not (readBuffer Is Nothing) Then
                TheFileStream.Write(readBuffer, 0, readBuffer.Length)
                Dim offset As Integer
                offset = readBuffer.Length
                RaiseEvent MultiMessageProgress(offset, SourceLength)
                Do While (offset < SourceLength)
                    Dim len As Integer = 0
                    ' The total returned by later reads is discarded. SourceLength from the first
                    ' read decides when the loop ends.
                    readBuffer = Me.GetDBVersionDataPart(versionGUID, offset, MLength, len)
                    TheFileStream.Write(readBuffer, 0, readBuffer.Length)
                    offset += readBuffer.Length
                    ' A zero-length slice throws because offset would stop advancing and the loop
                    ' would never finish.
                    If (readBuffer.Length = 0) Then Throw New BW2Exception("invalid file")
                    RaiseEvent MultiMessageProgress(offset, SourceLength)
                Loop
            End If
        Finally
            TheFileStream.Close()
        End Try
    End Sub


End Class

' Keeps client-side bookkeeping for files under the user's Files folder and provides shared
' helpers for reading files, hashing bytes and moving files. Initialize must run before the path
' fields are usable: it creates the Files, Open and Close folders and loads the files.info index
' into m_Files, with m_IDs mapping each file ID to its array slot. A table of blocked file
' extensions and their security levels is loaded by InitBlockedTypes. The application's item
' created, updated and deleted events for the file-security business object keep that table
' current, and BlockingLevel reads from it.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects
Partial Public Class FileManager

    Private _attachmentManager As AttachmentManager
    Public Property AttachmentManager As AttachmentManager
        <DebuggerStepThrough>
        Get
            Return _attachmentManager
        End Get
        Set(value As AttachmentManager)
            _attachmentManager = value
        End Set
    End Property


#Region "Old imports"
    Private m_OverHead As Integer = 10

    ''' <summary>
    ''' One entry of the files.info index. Locked reads as true whenever LockGuid is non-empty.
    ''' </summary>
    Friend Structure FileInfo
        Dim PortalGUID As String
        Dim ID As Long
        Dim Version As Long
        Dim Name As String
        Dim Path As String
        Dim IsReadOnly As Boolean
        Dim LastWrite As Date
        Dim LockGuid As String

        Public Property Locked As Boolean
            Set(value As Boolean)

            End Set
            Get
                Return LockGuid <> ""
            End Get
        End Property

        ''' <summary>
        ''' Path and Name are joined with no separator added.
        ''' </summary>
        ReadOnly Property FullName As String
            Get
                Return Path & Name
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' m_IDs maps a file ID to its index in m_Files. A bound of -1 makes m_Files start as an empty
    ''' array.
    ''' </summary>
    Friend m_IDs As New Hashtable
    Friend m_Files(-1) As FileInfo
    Private m_FileCount As Integer


    Private WithEvents m_App As Application
    Friend m_PathInfos As String = ""
    Friend m_PathOpen As String = ""
    Friend m_PathClose As String = ""


    Friend Sub New(ByVal App As Application)
        m_App = App

        AttachmentManager = New NullAttachmentManagerBase()
    End Sub

    ''' <summary>
    ''' Assumes UserPath ends with a separator. Each folder is created only if missing, then the
    ''' index is loaded.
    ''' </summary>
    Friend Sub Initialize()
        m_PathInfos = m_App.Portal.UserPath & "Files\"

        m_PathOpen = m_PathInfos & "Open\"
        m_PathClose = m_PathInfos & "Close\"

        If Not IO.Directory.Exists(m_PathInfos) Then
            IO.Directory.CreateDirectory(m_PathInfos)
        End If
        If Not IO.Directory.Exists(m_PathOpen) Then
            IO.Directory.CreateDirectory(m_PathOpen)
        End If
        If Not IO.Directory.Exists(m_PathClose) Then
            IO.Directory.CreateDirectory(m_PathClose)
        End If

        ReadInfos()
    End Sub

    ''' <summary>
    ''' Resets the index to empty, as if no files.info existed.
    ''' </summary>
    Private Sub Clear()
        m_FileCount = 0
        ReDim m_Files(-1)
        m_IDs = New Hashtable
    End Sub

    ''' <summary>
    ''' Record layout: an Int32 count, then for each entry the portal GUID string, Int64 ID, Int64
    ''' version, path and name strings, a read-only byte, a locked byte and, only when locked, Int64
    ''' ticks of the last write. On any read error the error is traced, the index is cleared and
    ''' files.info is deleted, so the next read starts empty. m_FileCount is set only on success.
    ''' </summary>
    Friend Sub ReadInfos()

        If Not IO.File.Exists(m_PathInfos + "files.info") Then
            Clear()
            Return
        End If

        Dim fs As IO.FileStream = New IO.FileStream(m_PathInfos + "files.info", IO.FileMode.Open, IO.FileAccess.Read)
        Dim br As IO.BinaryReader = New IO.BinaryReader(fs)

        Dim files As Integer

        Try

            files = br.ReadInt32

            ReDim m_Files(files - 1)
            m_IDs = New Hashtable

            For i As Integer = 0 To files - 1

                m_Files(i).PortalGUID = br.ReadString
                m_Files(i).ID = br.ReadInt64
                m_Files(i).Version = br.ReadInt64
                m_Files(i).Path = br.ReadString
                m_Files(i).Name = br.ReadString
                m_Files(i).IsReadOnly = br.ReadByte <> 0
                Dim bLocked As Boolean = br.ReadByte <> 0
                m_Files(i).Locked = bLocked
                Try
                    ' The lock GUID is not stored in the file. It comes from the current user's
                    ' item locks, and any failure, such as no matching row, leaves it empty.
                    m_Files(i).LockGuid = m_App.Portal.GetTable("SELECT ItemLock_InstanceGuid FROM tbw2ItemsLocks, tbw2Sessions WHERE ItemLock_Item_ID=" & m_Files(i).ID & " AND ItemLock_Session_Guid = Session_Guid AND Session_User_ID=" & m_App.Portal.User.ID).GetValue(0, 0).ToString

                Catch
                    m_Files(i).LockGuid = ""
                End Try
                ' The ticks are present only for entries written as locked, so they must be read
                ' conditionally to keep the reader aligned with the next entry.
                If bLocked Then m_Files(i).LastWrite = New DateTime(br.ReadInt64)
                
                ' A duplicate ID makes Add throw, which sends control to the catch block and
                ' discards the whole index.
                m_IDs.Add(m_Files(i).ID, i)

            Next

        Catch ex As Exception

            m_App.m_StartItem.Portal.m_Trace.BW2Trace(ex, Me)

            br.Close()
            fs.Close()

            Clear()
            Try
                IO.File.Delete(m_PathInfos + "files.info")
            Catch ex2 As Exception
                m_App.m_StartItem.Portal.m_Trace.BW2Trace(ex2, Me)
            End Try

            Return

        End Try

        br.Close()
        fs.Close()

        m_FileCount = files

    End Sub

    ''' <summary>
    ''' Returns Nothing when the ID is not in the index.
    ''' </summary>
    Public Function GetFullName(ByVal ID As Long) As String

        If m_IDs.ContainsKey(ID) Then

            Dim index As Integer = m_IDs(ID)
            GetFullName = m_Files(index).FullName

        End If

    End Function

#End Region

    ''' <summary>
    ''' The array is sized to the stream length, so an empty file yields an empty array. Any failure
    ''' is rethrown as BW2Exception naming the file.
    ''' </summary>
    Public Shared Function GetFileBytes(ByVal filename As String) As Byte()
        Try

            Using fl As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
                Dim bytes(fl.Length - 1) As Byte
                fl.Read(bytes, 0, bytes.Length)
                Return bytes
            End Using

        Catch ex As Exception
            Throw New BW2Exception("unable to read file: " & filename, ex)
        End Try
    End Function

    ''' <summary>
    ''' HMAC-SHA1 over the bytes, giving 20 bytes. Nothing is hashed as an empty array. Both
    ''' overloads use the same key, so a byte array and a file with the same content hash alike.
    ''' </summary>
    Public Shared Function GetFileHash(ByVal bFile As Byte()) As Byte()

        If bFile Is Nothing Then bFile = New Byte(-1) {}

        Dim key As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0}
        Dim provider As System.Security.Cryptography.HMACSHA1 = New System.Security.Cryptography.HMACSHA1(key)
        Return provider.ComputeHash(bFile)
    End Function

    ''' <summary>
    ''' Streams the file instead of loading it, giving the same result as the byte-array overload.
    ''' </summary>
    Public Shared Function GetFileHash(ByVal fileName As String) As Byte()


        Using file As System.IO.FileStream = System.IO.File.OpenRead(fileName)
            Using hmac As New System.Security.Cryptography.HMACSHA1(New Byte() {&H0, &H0, &H0, &H0, &H0, &H0})
                Return hmac.ComputeHash(file)
            End Using
        End Using

    End Function

    Dim m_blockedTypes As New Hashtable
    Dim m_blockedIdTypes As New Hashtable
    Dim FileSecurityBOID As Long

    ''' <summary>
    ''' Without id, clears and reloads every row. With id, reloads only that security level row.
    ''' m_blockedIdTypes maps row ID to extension and m_blockedTypes maps extension to level. Errors
    ''' are traced and swallowed, leaving whatever was already loaded.
    ''' </summary>
    Friend Sub InitBlockedTypes(Optional ByVal id As Long = Long.MinValue)
        Try
            FileSecurityBOID = m_App.Portal.ConfigurationInfo.BusinessObjectInfos("acd0a2f1-0cb8-46a5-a25b-fdc3729724d5").ID
            Dim dbs As Database.DBScript = m_App.CreateDBScript()
            Dim selectstr As String = ""
            If id > Long.MinValue Then
                selectstr = " AND FileSecurityLevel_ID=" & id
            End If
            dbs.AddSelect("filetypes", String.Concat("SELECT FileSecurityLevel_ID, FileSecurityLevel_Type AS FileType, FileSecurityLevel_Level AS SecurityLevel FROM tbw2FileSecurityLevels WHERE FileSecurityLevel_BOID=", CStr(FileSecurityBOID), selectstr))
            With dbs.Execute().GetTable("filetypes")
                If id = Long.MinValue Then
                    m_blockedTypes.Clear()
                    m_blockedIdTypes.Clear()
                End If
                For i As Integer = 0 To .RowCount - 1
                    ' Normalises the extension, e.g. " .PDF " becomes ".pdf".
                    Dim ext = CStr(.GetValue(i, 1)).ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim
                    Dim oldExt As String = m_blockedIdTypes(CLng(.GetValue(i, 0)))
                    ' If a row's extension changed, the old extension is dropped so it no longer
                    ' blocks.
                    If oldExt IsNot Nothing AndAlso oldExt <> ext Then m_blockedTypes.Remove(oldExt)
                    m_blockedIdTypes(CLng(.GetValue(i, 0))) = ext
                    m_blockedTypes(ext) = CInt(.GetValue(i, 2))
                Next
            End With

        Catch ex As System.Exception
            m_App.Portal.Trace.BW2Trace(ex, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the text from the last dot, including the dot, and lower-cases it, e.g. "a.b.PDF"
    ''' gives ".pdf". A name with no dot, or an unlisted extension, gives 0, because the Nothing
    ''' lookup converts to 0.
    ''' </summary>
    Public Function BlockingLevel(ByVal filename As String) As Integer
        Dim index As Integer = filename.LastIndexOf(".")

        If index < 0 Then Return 0

        Dim ext = filename.Substring(index)
        BlockingLevel = m_blockedTypes(ext.ToLower(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' A new or changed security level row reloads only that row.
    ''' </summary>
    Private Sub m_App_ItemCreated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemCreated
        If boi.ID = FileSecurityBOID Then InitBlockedTypes(ItemID)
    End Sub

    Private Sub m_App_ItemUpdated(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemUpdated
        If boi.ID = FileSecurityBOID Then InitBlockedTypes(ItemID)
    End Sub

    ''' <summary>
    ''' Removes both mappings of the deleted row, so its extension stops blocking.
    ''' </summary>
    Private Sub m_App_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles m_App.ItemDelete
        If boi.ID = FileSecurityBOID Then
            Dim ext As String = m_blockedIdTypes.Item(ItemID)
            If ext IsNot Nothing Then
                m_blockedIdTypes.Remove(ItemID)
                m_blockedTypes.Remove(ext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the destination, then moves. If either step fails, it falls back to copying with
    ''' overwrite and deleting the source.
    ''' </summary>
    Public Shared Sub ForceMove(ByVal SourceFileName As String, ByVal DestinationFileName As String)
        Try
            Tools.FileFunctions.DeleteFile(DestinationFileName)
            System.IO.File.Move(SourceFileName, DestinationFileName)
        Catch
            System.IO.File.Copy(SourceFileName, DestinationFileName, True)
            Tools.FileFunctions.DeleteFile(SourceFileName)
        End Try
    End Sub
End Class
End Namespace

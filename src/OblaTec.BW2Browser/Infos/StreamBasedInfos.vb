' Keeps a growable array of StreamBasedInfo items, with two Hashtables that map each item's ID and
' GUID to its array index. It saves and loads the whole list as a versioned, optionally encrypted
' .BW2Info file under the portal's user path. Items arrive through Update (from a binary update
' stream), through Add, or through Load (from the cache file). They leave through Remove, which
' the application's ItemDelete event also calls. Subclasses supply CreateItem,
' CacheVersionRequired and the On* hooks; StreamBasedInfo holds the shared ID, GUID and version
' header and hands entry-specific data to its own subclass hooks. Update and Remove set m_changed,
' and only a completed Save clears it.
Option Strict On
Option Explicit On

Imports System.IO

Namespace Infos

    Public MustInherit Class StreamBasedInfos
        Implements IEnumerable, IDisposable

        Dim m_Portal As Portal
        Private WithEvents Application As Application
        ''' <summary>
        ''' Number of slots Add appends each time the array is full, so the array grows in steps of
        ''' ten rather than one slot per item.
        ''' </summary>
        Dim m_OverHead As Integer = 10

        ''' <summary>
        ''' Capacity can exceed m_Count; only indices 0 to m_Count-1 hold live items, and the two
        ''' Hashtables store those indices as boxed Integers.
        ''' </summary>
        Protected m_Items(-1) As StreamBasedInfo
        Protected m_Count As Integer
        ''' <summary>
        ''' Keys are boxed Long IDs, so lookups must pass a Long; a boxed Integer of the same value
        ''' does not match a Long key in a Hashtable.
        ''' </summary>
        Protected m_IDs As New Hashtable
        Protected m_GUIDs As New Hashtable

        ''' <summary>
        ''' Selects both the header version that Save writes and Load checks, and the transform
        ''' StreamBasedInfo applies to its additional files.
        ''' </summary>
        Friend streaminfoversion As Long = 2 '0:no cryptographie;1:crypt;2:cache.fastencrypt
        ''' <summary>
        ''' Load splits the header Int64 by integer division: with version 2 and
        ''' CacheVersionRequired 5, Save writes 2*2^60+5, and Load gets ver = 2 and a remainder of
        ''' 5.
        ''' </summary>
        Const streaminfoversionbase As Long = 1152921504606846976 '2^60 is version, below is CVR
        Friend cryptokey As String = "BW2StreamInfoCache"

        ''' <summary>
        ''' Set by Update and Remove, cleared only at the end of a successful Save, and exposed
        ''' through HasChanged.
        ''' </summary>
        Friend m_changed As Boolean = False

        Friend Sub New(ByVal Portal As Portal)
            m_Portal = Portal
            Application = Portal.Application
        End Sub

        Protected Overridable Sub OnDispose()

        End Sub

        ''' <summary>
        ''' Runs the subclass hook first, while the portal and maps are still set, and then drops
        ''' the references; afterwards m_Items is Nothing, so the collection can no longer be used.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            OnDispose()
            m_Portal = Nothing
            m_IDs.Clear()
            m_GUIDs.Clear()
            m_Items = Nothing
            Application = Nothing
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Trims the array to exactly m_Count slots, so the enumerator does not yield the spare
            ' slots left by Add's growth; with m_Count 0 it becomes an empty array.
            ReDim Preserve m_Items(m_Count - 1)
            Return m_Items.GetEnumerator
        End Function

        Friend Sub Clear()
            ReDim m_Items(-1)
            m_Count = 0
            m_IDs = New Hashtable
            m_GUIDs = New Hashtable
        End Sub


        Public ReadOnly Property Portal() As Portal
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_Portal
            End Get
        End Property

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function Exists(ByVal ID As Long) As Boolean
            Return m_IDs.ContainsKey(ID)
        End Function

        Public Function Exists(ByVal GUID As String) As Boolean
            Return m_GUIDs.ContainsKey(GUID)
        End Function

        Default Public ReadOnly Property Item(ByVal ID As Long) As StreamBasedInfo
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                If Not m_IDs.ContainsKey(ID) Then
                    Throw New ArgumentException("invalid id " & ID)
                End If

                Try
                    ' The map stores the index as a boxed Integer, hence the CInt before indexing
                    ' m_Items.
                    Item = m_Items(CInt(m_IDs(ID)))
                Catch
                End Try
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal GUID As String) As StreamBasedInfo
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                If Not m_GUIDs.ContainsKey(GUID) Then
                    Throw New ArgumentException("invalid guid " & GUID)
                End If

                Try
                    Item = m_Items(CInt(m_GUIDs(GUID)))
                Catch
                End Try
            End Get
        End Property


        Public ReadOnly Property Count() As Integer
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_Count
            End Get
        End Property

        <System.Diagnostics.DebuggerStepThrough()> _
        Public Function GetItem(ByVal Index As Integer) As StreamBasedInfo
            ' Checks against m_Count rather than the array bound, because slots beyond m_Count are
            ' spare capacity.
            If Index < 0 OrElse Index > m_Count - 1 Then
                Throw New ArgumentException("index out of range")
            End If

            Return m_Items(Index)
        End Function

        Friend Sub Add(ByVal SBI As StreamBasedInfo)
            ' An empty GUID or a zero ID is rejected because both serve as unique keys; a
            ' duplicate GUID or ID makes Hashtable.Add throw.
            If SBI.GUID = "" Then
                Throw New ArgumentException("guid can not be empty")
            End If

            If SBI.ID = 0 Then
                Throw New ArgumentException("id can not be zero")
            End If

            ' Grows when the next free index exceeds the upper bound. Starting from an empty array
            ' (bound -1), the first Add gives bound 9, which is ten slots; the eleventh Add
            ' (m_Count 10) grows it to bound 19.
            If m_Items.GetUpperBound(0) < m_Count Then
                ReDim Preserve m_Items(m_Items.GetUpperBound(0) + m_OverHead)
            End If

            m_Items(m_Count) = SBI
            m_GUIDs.Add(SBI.GUID, m_Count)
            m_IDs.Add(SBI.ID, m_Count)
            m_Count += 1
        End Sub

        ''' <summary>
        ''' Applies one record whose header the caller has already read. An active record either
        ''' updates the item with the same GUID in place, between BeforeInsert and AfterInsert, or
        ''' creates, reads and adds a new item and then calls OnAdd. An inactive record removes the
        ''' matching item if one exists. Only active records set the result to ID; an inactive
        ''' record returns the Function's default, 0.
        ''' </summary>
        Friend Function Update(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long, ByVal br As BinaryReader, Optional ByVal bActive As Boolean = True) As Long
            m_changed = True

            If bActive Then
                If m_GUIDs.ContainsKey(GUID) Then
                    Dim Index As Integer = CInt(m_GUIDs(GUID))
                    BeforeInsert(m_Items(Index))
                    ' The version is set before ReadUpdate, so the item's ReadValues and its
                    ' Changed handlers already see the new version.
                    m_Items(Index).m_Version = Version
                    m_Items(Index).ReadUpdate(br)
                    AfterInsert(m_Items(Index))
                Else
                    Dim SBI As StreamBasedInfo = CreateItem(ID, GUID, Version)
                    SBI.ReadUpdate(br)
                    Add(SBI)
                    ' OnAdd runs only after the item is indexed, so the hook can already find it
                    ' by ID or GUID.
                    OnAdd(SBI)
                End If
                Update = ID
            Else
                If m_GUIDs.ContainsKey(GUID) Then
                    Dim Index As Integer = CInt(m_GUIDs(GUID))
                    Remove(m_Items(Index))
                End If
            End If
        End Function

        ''' <summary>
        ''' Behaves like the active branch of the other overload, but reads the header itself: an
        ''' Int64 ID, a length-prefixed GUID string and an Int64 version, in that order.
        ''' </summary>
        Friend Function Update(ByVal br As BinaryReader) As Long
            Dim ID As Long = br.ReadInt64
            Dim GUID As String = br.ReadString
            Dim Version As Long = br.ReadInt64

            If m_GUIDs.ContainsKey(GUID) Then
                Dim Index As Integer = CInt(m_GUIDs(GUID))
                BeforeInsert(m_Items(Index))
                m_Items(Index).m_Version = Version
                m_Items(Index).ReadUpdate(br)
                AfterInsert(m_Items(Index))
            Else
                Dim SBI As StreamBasedInfo = CreateItem(ID, GUID, Version)
                SBI.ReadUpdate(br)
                Add(SBI)
                OnAdd(SBI)
            End If

            Update = ID
        End Function

        ''' <summary>
        ''' Subclasses override this to build their item type; the base body returns Nothing. Load
        ''' calls it with 0, an empty GUID and 0, then fills the item from the stream.
        ''' </summary>
        Protected Overridable Function CreateItem(ByVal ID As Long, ByVal GUID As String, ByVal Version As Long) As StreamBasedInfo

        End Function

        ''' <summary>
        ''' OnRemove and the portal cache cleanup run first, while the item is still indexed. Later
        ''' items then shift down one slot, and both maps are rebuilt with every index above the
        ''' removed one decreased by one. With five items and index 1 removed, Array.Copy moves
        ''' indices 2..4 to 1..3 (5-1-1 = 3 elements), and a GUID that mapped to 3 now maps to 2.
        ''' </summary>
        Protected Friend Overridable Sub Remove(ByVal SBI As StreamBasedInfo)
            m_changed = True

            OnRemove(SBI)
            Portal.Cache.RemoveByBOID(SBI.ID)

            ' The index has to be read before the ID key is removed from m_IDs.
            Dim tm_Index As Integer = CInt(m_IDs(SBI.ID))
            m_GUIDs.Remove(SBI.m_GUID)
            m_IDs.Remove(SBI.ID)

            ' The old last slot still holds a reference after the copy, but it lies at m_Count
            ' after the decrement, outside the range GetItem and the enumerator use.
            Array.Copy(m_Items, tm_Index + 1, m_Items, tm_Index, m_Count - tm_Index - 1)
            m_Count -= 1

            ' New tables are built instead of editing the existing ones in place, because a
            ' Hashtable cannot be changed while For Each enumerates it.
            Dim tm_GUIDs As New Hashtable
            Dim tm_IDs As New Hashtable

            For Each tm_DE As DictionaryEntry In m_GUIDs
                Dim tm_Val As Integer = CInt(tm_DE.Value)
                If tm_Val > tm_Index Then tm_Val -= 1
                tm_GUIDs(tm_DE.Key) = tm_Val
            Next

            For Each tm_DE As DictionaryEntry In m_IDs
                Dim tm_Val As Integer = CInt(tm_DE.Value)
                If tm_Val > tm_Index Then tm_Val -= 1
                tm_IDs(tm_DE.Key) = tm_Val
            Next

            m_GUIDs.Clear()
            m_IDs.Clear()
            m_GUIDs = tm_GUIDs
            m_IDs = tm_IDs
        End Sub

        Friend ReadOnly Property Path() As String
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_Portal.UserPath
            End Get
        End Property

        Protected Overridable ReadOnly Property Filename() As String
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                ' Subclasses override this base name; Load and Save append .BW2Info and
                ' .BW2InfoTemp to it.
                Filename = Path & "Infos"
            End Get
        End Property

        ''' <summary>
        ''' Returns False when no cache file exists and True once every item is read. Any failure
        ''' deletes the cache file and throws BW2Exception. Layout: an Int64 header; then, for a
        ''' version above 0, an Int32 ignored length, an Int32 payload length and the payload bytes.
        ''' The plain or decrypted data holds an Int32 count followed by that many items.
        ''' </summary>
        Friend Function Load() As Boolean
            If Not System.IO.File.Exists(Filename & ".BW2Info") Then Return False

            Dim fs As FileStream
            Dim br As BinaryReader
            Dim ms As MemoryStream

            ' Existing items are discarded before the file is opened, so the collection never
            ' mixes old items with loaded ones.
            Clear()

            Try
                'Open stream
                fs = New FileStream(Filename & ".BW2Info", FileMode.Open, FileAccess.Read)
                br = New BinaryReader(fs)

                'Pruefsumme
                Dim X As Long = br.ReadInt64
                Dim ver As Long = X \ streaminfoversionbase
                ' The header must match both this class's CacheVersionRequired and the current
                ' streaminfoversion. A file written with version 1 while the setting is 2 counts
                ' as expired, ends in the Catch block, and the file is deleted.
                If X - streaminfoversion * streaminfoversionbase <> CacheVersionRequired OrElse streaminfoversion <> ver Then
                    Throw New BW2Global.BW2Exception("Cache version expired.")
                End If
                If ver > 0 Then
                    ms = New MemoryStream()
                    Dim tlenuncompressed As Integer = br.ReadInt32
                    Dim tlen As Integer = br.ReadInt32
                    Dim ba(tlen - 1) As Byte
                    br.Read(ba, 0, tlen)
                    ' The whole payload is now in memory, so the file reader is closed and the
                    ' rest is read from a MemoryStream over the decrypted bytes.
                    br.Close()
                    If ver = 1 Then
                        Dim cp As New BW2Global.Security.CryptoProvider
                        Try
                            ba = cp.Decrypt(ba, cryptokey)
                        Catch ex As Exception
                            Throw New BW2Global.BW2Exception("Cached file invalid: " & fs.Name, ex)
                        End Try
                    ElseIf ver = 2 Then
                        ba = Cache.FastDecrypt(ba)
                    End If
                    ms = New MemoryStream(ba, False)
                    br = New BinaryReader(ms)
                End If


                ' Sizes the array to exactly the stored count, so the next Add grows it by
                ' m_OverHead.
                m_Count = br.ReadInt32()
                ReDim m_Items(m_Count - 1)
                m_GUIDs = New Hashtable
                m_IDs = New Hashtable

                'Read Items
                For I As Integer = 0 To m_Count - 1
                    ' Items start empty and are filled by ReadFromStream, which reads the header
                    ' written by WriteToStream and then the subclass part.
                    Dim SBI As StreamBasedInfo = CreateItem(0, "", 0)
                    SBI.ReadFromStream(br)
                    If SBI.GUID = "" Then
                        Throw New Exception("guid can not be empty")
                    End If

                    If SBI.ID = 0 Then
                        Throw New Exception("id can not be zero")
                    End If
                    m_Items(I) = SBI
                    m_GUIDs.Add(SBI.GUID, I)
                    m_IDs.Add(SBI.ID, I)
                    OnAdd(SBI)

                    ' Calls Application.DoEvents at I = 0, 50, 100 and so on.
                    If I Mod 50 = 0 Then Application.DoEvents(True)
                Next

                Return True
            Catch ex As Exception
                ' The inner Try keeps a failing close or delete from replacing the original error,
                ' which is passed on as the inner exception.
                Try
                    fs.Close() : fs = Nothing
                    System.IO.File.Delete(Filename & ".BW2Info")
                Catch
                End Try
                Throw New BW2Global.BW2Exception("Cached file invalid", ex)
            Finally
                If Not br Is Nothing Then br.Close()
                If Not fs Is Nothing Then fs.Close()
                If Not ms Is Nothing Then ms.Close()
            End Try
        End Function

        Protected Overridable Sub OnAdd(ByVal SBI As StreamBasedInfo)
        End Sub

        Protected Overridable Sub BeforeInsert(ByVal SBI As StreamBasedInfo)
        End Sub

        Protected Overridable Sub AfterInsert(ByVal SBI As StreamBasedInfo)

        End Sub

        Protected Overridable Sub OnRemove(ByVal SBI As StreamBasedInfo)
        End Sub

        Friend ReadOnly Property HasChanged() As Boolean
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_changed
            End Get
        End Property

        ''' <summary>
        ''' Writes a .BW2InfoTemp file first, and only after it is complete deletes the old .BW2Info
        ''' and renames the temp file. An exception while writing leaves the previous cache file in
        ''' place and m_changed set.
        ''' </summary>
        Friend Sub Save()
            'Wenn die Datei existiert, dann loeschen
            If System.IO.File.Exists(Filename & ".BW2InfoTemp") Then
                System.IO.File.Delete(Filename & ".BW2InfoTemp")
            End If

            Dim fs As FileStream
            Dim bw As BinaryWriter
            Dim bwInner As BinaryWriter
            Dim ms As MemoryStream

            Dim ver As Long = streaminfoversion

            Try
                'Open stream
                fs = New FileStream(Filename & ".BW2InfoTemp", FileMode.Create, FileAccess.Write)
                bw = New BinaryWriter(fs)
                ' Puts streaminfoversion in the multiples of 2^60 and CacheVersionRequired below
                ' them, matching the check in Load.
                bw.Write(CacheVersionRequired + streaminfoversion * streaminfoversionbase)
                If ver > 0 Then
                    ' Keeps the layout Load expects; Load reads this value and ignores it.
                    bw.Write(CInt(0)) 'uncompressed len cache is unused
                    ms = New MemoryStream(131072)
                    bwInner = New BinaryWriter(ms)
                Else
                    ' At version 0 the count and items go straight into the file with no length
                    ' prefix, and Load reads them directly from the file reader.
                    bwInner = bw
                End If

                bwInner.Write(m_Count)
                For i As Integer = 0 To m_Count - 1
                    m_Items(i).WriteToStream(bwInner)
                Next
                If ver > 0 Then
                    Dim ba() As Byte = ms.ToArray
                    ' For any version above 0, the payload is passed through Cache.FastEncrypt and
                    ' written with its Int32 length in front.
                    ba = Cache.FastEncrypt(ba)
                    bw.Write(ba.Length)
                    bw.Write(ba, 0, ba.Length)
                End If
            Finally
                ' At version 0, bw and bwInner are the same writer, so it is closed only once, by
                ' the next line.
                If Not bw Is bwInner Then bw.Close()
                If Not bwInner Is Nothing Then bwInner.Close()
                If Not fs Is Nothing Then fs.Close()
                If Not ms Is Nothing Then ms.Close()
            End Try

            'Wenn ohne Fehler bis hierher , dann :

            'Alte Datei loeschen und temp umbenennen
            If System.IO.File.Exists(Filename & ".BW2Info") Then
                System.IO.File.Delete(Filename & ".BW2Info")
            End If

            System.IO.File.Move(Filename & ".BW2InfoTemp", Filename & ".BW2Info")
            m_changed = False
        End Sub

        ''' <summary>
        ''' Version to check if there are corresponding assets and code used in the cache
        ''' </summary>
        Protected MustOverride ReadOnly Property CacheVersionRequired As Long

        ''' <summary>
        ''' Keeps the collection in step with deletions reported by the application. An ID indexed
        ''' here is removed through Remove, which also runs OnRemove and clears the portal cache
        ''' entries for that ID.
        ''' </summary>
        Private Sub Application_ItemDelete(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo) Handles Application.ItemDelete
            If m_IDs.ContainsKey(ItemID) Then
                Dim Index As Integer = CInt(m_IDs(ItemID))
                Dim SBI As StreamBasedInfo = m_Items(Index)
                If Not SBI Is Nothing Then
                    Remove(SBI)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One cached entry. It holds the ID, GUID, version and business solution GUID, and leaves
    ''' entry-specific data to ReadValues, OnWriteToStream and OnReadFromStream.
    ''' </summary>
    Public MustInherit Class StreamBasedInfo
        Public Event Changed()

        Protected m_Infos As StreamBasedInfos
        Friend m_ID As Long
        Friend m_GUID As String
        Friend m_BusinessSolutionGUID As String
        ''' <summary>
        ''' Stays -1 when an item is built only from its collection and is never read from a stream
        ''' or given a version.
        ''' </summary>
        Friend m_Version As Long = -1

        Friend Sub New(ByVal Infos As StreamBasedInfos, ByVal ID As Long, ByVal GUID As String, ByVal Version As Long)
            m_Infos = Infos
            m_ID = ID
            m_GUID = GUID
            m_Version = Version
        End Sub

        Friend Sub New(ByVal Infos As StreamBasedInfos)
            m_Infos = Infos
        End Sub

        Public Overridable ReadOnly Property ID() As Long
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_ID
            End Get
        End Property

        Public Overridable ReadOnly Property GUID() As String
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_GUID
            End Get
        End Property

        Public Overridable ReadOnly Property BusinessSolutionGUID() As String
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_BusinessSolutionGUID
            End Get
        End Property

        Public ReadOnly Property Version() As Long
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_Version
            End Get
        End Property

        Public ReadOnly Property Portal() As Portal
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Return m_Infos.Portal
            End Get
        End Property


        ''' <summary>
        ''' Reads exactly six table slots. Each slot starts with an Int32 flag; only a positive flag
        ''' is followed by an Int32 length and the table data, otherwise the slot stays an empty
        ''' Table. The business solution GUID comes from the first row of table 0 when that column
        ''' exists; then the subclass reads the tables and Changed is raised.
        ''' </summary>
        Friend Sub ReadUpdate(ByVal br As BinaryReader)
            ' Tooltip:
            ' to be overwritten in the actual class
            ' Tooltip:
            ' read in actual data

            Dim Tables(5) As Tools.Table

            For I As Integer = 0 To 5
                Tables(I) = New OblaTec.BW2Browser.Tools.Table
                If br.ReadInt32 > 0 Then
                    ' The length is read only to move the stream past it; the table parser reads
                    ' its own data.
                    Dim len As Integer = br.ReadInt32()
                    Tables(I).CreateFromBinaryReader(br)
                End If
            Next

            If Tables(0).Columns("BusinessSolutionGUID") Then m_BusinessSolutionGUID = _
                    CStr(Tables(0).GetValue(0, "BusinessSolutionGUID"))

            ReadValues(Tables)
            RaiseEvent Changed()
        End Sub

        Protected Overridable Sub ReadValues(ByVal tb() As Tools.Table)
            ' implementation of required code goes in here
        End Sub


        ' Tooltip:
        ' to be overwritten in the actual class
        ' Tooltip:
        ' class-specific actions to be done before deletion
        '
        ' NOTE:
        '
        ' default actions by base class necessary to keep data consistency
        ' remains unaffected by this method

        Protected Overridable Sub OnDelete()
            ' implementation of required code goes in here
        End Sub

        ' Tooltip:
        ' to be called by child class in order to remove
        ' class-specific additional files

        Protected Sub RemoveAdditionalFile(ByVal NameAddition As String, _
            ByVal Extension As String)
            ' Paths follow the pattern Streams\GUID[_NameAddition].Extension under the user path;
            ' GUID abc, addition thumb and extension png give Streams\abc_thumb.png.
            Dim tm_Filename As String = m_Infos.Path & "Streams\" & GUID
            If NameAddition <> "" Then tm_Filename &= "_" & NameAddition
            tm_Filename &= "." & Extension
            If System.IO.File.Exists(tm_Filename) Then System.IO.File.Delete(tm_Filename)
        End Sub

        ' Tooltip:
        ' to be called by child class in order to save
        ' class-specific additional files

        Protected Sub SaveAdditionalFile(ByVal NameAddition As String, _
            ByVal Extension As String, ByVal b() As Byte)
            Dim tm_Filename As String = m_Infos.Path & "Streams\" & GUID
            If NameAddition <> "" Then tm_Filename &= "_" & NameAddition
            tm_Filename &= "." & Extension

            ' The existing file is deleted first, so passing Nothing or an empty array removes the
            ' file and writes nothing.
            If System.IO.File.Exists(tm_Filename) Then System.IO.File.Delete(tm_Filename)

            If Not b Is Nothing AndAlso b.Length > 0 Then
                Dim fs As New FileStream(tm_Filename, FileMode.Create, FileAccess.Write)
                Try
                    ' The bytes are transformed according to streaminfoversion, and
                    ' LoadAdditionalFile reverses this using the same setting; at version 0 they
                    ' are written unchanged.
                    If m_Infos.streaminfoversion = 1 Then
                        b = (New BW2Global.Security.CryptoProvider).Encrypt(b, m_Infos.cryptokey _
                                , BW2Global.Security.EncryptionMethod.Aes _
                               , BW2Global.Security.CompressionMethod.None _
                               , BW2Global.Security.MessageAuthenticationMethod.HmacSha256)
                    ElseIf m_Infos.streaminfoversion = 2 Then
                        b = Cache.FastEncrypt(b)
                    End If
                    fs.Write(b, 0, b.Length)
                Finally
                    fs.Close()
                End Try
            End If
        End Sub

        ' Tooltip:
        ' to be called by child class in order to load
        ' class-specific additional files

        Protected Function LoadAdditionalFile(ByVal NameAddition As String, _
            ByVal Extension As String) As Byte()
            Dim tm_Filename As String = m_Infos.Path & "Streams\" & GUID
            If NameAddition <> "" Then tm_Filename &= "_" & NameAddition
            tm_Filename &= "." & Extension

            If Not System.IO.File.Exists(tm_Filename) Then
                ' A missing file yields an empty array rather than Nothing, which also matches
                ' what SaveAdditionalFile leaves for empty content.
                Return New Byte(-1) {}
            End If
            Dim fs As FileStream
            Dim res() As Byte
            Try
                'Open stream
                fs = New FileStream(tm_Filename _
                    , FileMode.Open, FileAccess.Read)

                'Read file
                ReDim res(CInt(fs.Length) - 1)
                fs.Read(res, 0, res.Length)

                If m_Infos.streaminfoversion = 1 Then
                    ' The version 1 result is returned directly; the Finally block still closes
                    ' the file before the return completes.
                    Return (New BW2Global.Security.CryptoProvider).Decrypt(res, m_Infos.cryptokey)
                ElseIf m_Infos.streaminfoversion = 2 Then
                    res = Cache.FastDecrypt(res)
                End If

            Finally
                fs.Close()
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Writes the header in the order ReadFromStream reads it: Int64 ID, GUID string, Int64
        ''' version, business solution GUID string. Nothing is written as an empty string, so it
        ''' reads back as an empty string.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter)
            ' Tooltip:
            ' to be overwritten in the actual class
            ' Tooltip:
            ' write out class-specific data

            bw.Write(m_ID)
            bw.Write(m_GUID)
            bw.Write(m_Version)
            If m_BusinessSolutionGUID Is Nothing Then bw.Write("") Else bw.Write(m_BusinessSolutionGUID)

            OnWriteToStream(bw)
        End Sub

        Protected Overridable Sub OnWriteToStream(ByVal bw As BinaryWriter)
            ' implementation of required code goes in here
        End Sub

        Friend Sub ReadFromStream(ByVal br As BinaryReader)
            m_ID = br.ReadInt64
            m_GUID = br.ReadString
            m_Version = br.ReadInt64
            m_BusinessSolutionGUID = br.ReadString

            OnReadFromStream(br)
        End Sub

        Protected Overridable Sub OnReadFromStream(ByVal br As BinaryReader)
            ' implementation of required code goes in here
        End Sub

    End Class

End Namespace

' Caches storage group records, indexed by both numeric ID and GUID, and persists them to
' stgroups.info in the portal user's Cache folder. Insert puts each record into both tables.
' Exists and the two default Item properties look a record up by either key, and Item throws when
' the key is absent. Save writes a header, a count and each record through
' StorageGroupInfo.WriteToStream. Load reads them back in the same order and sends each through
' Insert. Dispose clears and releases both tables, so later use of the other members fails.
Imports System.IO

Namespace Infos

    Public Class StorageGroupInfos
        Implements IDisposable

        ''' <summary>
        ''' Both tables hold references to the same StorageGroupInfo objects.
        ''' </summary>
        Friend m_IDs As New Hashtable
        Private m_GUIDs As New Hashtable
        Private m_Portal As Portal

        Friend Sub New(ByVal Portal As Portal)
            MyBase.New()
            m_Portal = Portal
        End Sub

        Friend Sub Dispose()
            Me.m_Portal = Nothing
            Me.m_IDs.Clear()
            Me.m_GUIDs.Clear()
            Me.m_IDs = Nothing
            Me.m_GUIDs = Nothing
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Adds the record, or replaces the existing entry under the same key, in each table
        ''' separately; replacing by ID does not remove the old object's entry under its GUID, and
        ''' the reverse holds too.
        ''' </summary>
        Friend Sub Insert(ByVal SGI As StorageGroupInfo)
            If Me.m_IDs.ContainsKey(SGI.ID) Then
                Me.m_IDs.Item(SGI.ID) = SGI
            Else
                Me.m_IDs.Add(SGI.ID, SGI)
            End If
            If Me.m_GUIDs.ContainsKey(SGI.GUID) Then
                Me.m_GUIDs.Item(SGI.GUID) = SGI
            Else
                Me.m_GUIDs.Add(SGI.GUID, SGI)
            End If
        End Sub

        Public Function Exists(ByVal ID As Long) As Boolean
            Return Me.m_IDs.ContainsKey(ID)
        End Function

        Public Function Exists(ByVal GUID As String) As Boolean
            Return Me.m_GUIDs.ContainsKey(GUID)
        End Function

        ''' <summary>
        ''' Throws a plain Exception for an unknown key, so call Exists first when absence is
        ''' expected.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal GUID As String) As StorageGroupInfo
            Get
                If Me.m_GUIDs.ContainsKey(GUID) Then
                    Return CType(Me.m_GUIDs.Item(GUID), StorageGroupInfo)
                End If
                Throw New Exception("unknown GUID !")
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ID As Long) As StorageGroupInfo
            Get
                If Me.m_IDs.ContainsKey(ID) Then
                    Return CType(Me.m_IDs.Item(ID), StorageGroupInfo)
                End If
                Throw New Exception("unknown ID !")
            End Get
        End Property

        Friend ReadOnly Property Path() As String
            Get
                Return Me.m_Portal.UserPath & "Cache\"
            End Get
        End Property

        Friend Sub Save()
            Dim Path As String = Me.Path & "stgroups.info"
            ' FileMode.Create truncates any existing file, so a failed write leaves only part of
            ' the previous contents.
            Dim FS As New FileStream(Path, FileMode.Create)
            Dim BW As New BinaryWriter(FS)
            Try

            ' An Int64 header of 1; Load reads and discards it without checking its value.
            BW.Write(CType(1, Long))
            ' Records come from the GUID table, so one record is written for each distinct GUID.
            BW.Write(Me.m_GUIDs.Count)
            For Each DE As DictionaryEntry In Me.m_GUIDs
                CType(DE.Value, StorageGroupInfo).WriteToStream(BW)
            Next

            Finally
                BW.Close()
                FS.Close()
            End Try
        End Sub

        Friend Sub Load()
            Dim Path As String = Me.Path & "stgroups.info"

            If File.Exists(Path) Then
                Dim Count As Integer
                Dim FS As New FileStream(Path, FileMode.Open, FileAccess.Read)
                Dim BR As New BinaryReader(FS)
                Dim I As Integer
                Dim r As StorageGroupInfo
                Try

                BR.ReadInt64()
                Count = BR.ReadInt32
                ' Counts from 1, so a count of 0 reads no records; each record goes through
                ' Insert, which fills both lookup tables.
                For I = 1 To Count
                    r = New StorageGroupInfo
                    r.ReadFromStream(BR)
                    Me.Insert(r)
                Next
                Finally
                    BR.Close()
                    FS.Close()
                End Try
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Holds one storage group's ID, GUID, name and business solution GUID; the values are
    ''' read-only once constructed or loaded.
    ''' </summary>
    Public Class StorageGroupInfo
        Private m_BusinessSolutionGUID As String
        Private m_ID As Long
        Private m_GUID As String
        Private m_Name As String

        Friend Sub New()
            MyBase.New()
        End Sub

        Friend Sub New(ByVal ID As Long, ByVal GUID As String, ByVal Name As String, ByVal BusinessSolutionGUID As String)
            MyBase.New()
            Me.m_ID = ID
            Me.m_GUID = GUID
            Me.m_Name = Name
            Me.m_BusinessSolutionGUID = BusinessSolutionGUID

        End Sub

        Public ReadOnly Property ID() As Long
            Get
                Return Me.m_ID
            End Get
        End Property

        Public ReadOnly Property BusinessSolutionGUID() As String
            Get
                Return Me.m_BusinessSolutionGUID
            End Get
        End Property

        Public ReadOnly Property GUID() As String
            Get
                Return Me.m_GUID
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return Me.m_Name
            End Get
        End Property

        ''' <summary>
        ''' Layout: Int64 ID, then BusinessSolutionGUID, GUID and Name as strings, with Nothing
        ''' written as "". This order differs from the constructor's parameter order, and
        ''' ReadFromStream must follow it.
        ''' </summary>
        Friend Sub WriteToStream(ByVal bw As BinaryWriter)
            bw.Write(Me.m_ID)
            If Me.m_BusinessSolutionGUID Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_BusinessSolutionGUID)
            End If
            If Me.m_GUID Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_GUID)
            End If
            If Me.m_Name Is Nothing Then
                bw.Write("")
            Else
                bw.Write(Me.m_Name)
            End If
        End Sub

        Friend Sub ReadFromStream(ByVal br As BinaryReader)
            Me.m_ID = br.ReadInt64
            Me.m_BusinessSolutionGUID = br.ReadString
            Me.m_GUID = br.ReadString
            Me.m_Name = br.ReadString
        End Sub
    End Class

End Namespace

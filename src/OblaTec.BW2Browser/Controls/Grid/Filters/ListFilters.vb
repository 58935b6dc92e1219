' Holds an ordered list of named filter statements for a grid and keeps their display names
' unique. Each ListFilter resolves its caption key through the grid's business item and registers
' the result in the shared m_FilterNames table. It falls back to generated names when the caption
' is empty or already used by another filter. The list writes and reads itself as a version
' number, a count and, per filter, the statement and the caption key.
Imports System.IO

Namespace Controls.Grid.Filters
    Friend Class ListFilters
        Private m_Items As New ArrayList
        Private m_TG As TreeGrid
        Friend m_DefaultCaption As String = "ListFilter"
        ''' <summary>
        ''' Maps each current caption to its filter; AddName uses Hashtable.Add, so a name can be
        ''' registered only once.
        ''' </summary>
        Friend m_FilterNames As New Hashtable

        Friend Class ListFilter
            Friend m_Filters As ListFilters
            Private m_CaptionKey As String
            Private m_CurrentCaption As String
            Private m_Statement As String

            Friend Sub New(ByVal Filters As ListFilters)
                m_Filters = Filters
            End Sub

            Public Property [Statement]() As String
                Get
                    Return m_Statement
                End Get
                Set(ByVal Value As String)
                    m_Statement = Value
                End Set
            End Property

            Public Property CaptionKey() As String
                Get
                    Return m_CaptionKey
                End Get
                Set(ByVal Value As String)
                    m_CaptionKey = Value
                    SetCaption()
                End Set
            End Property

            Public ReadOnly Property CurrentCaption() As String
                Get
                    Return m_CurrentCaption
                End Get
            End Property

            ''' <summary>
            ''' Resolves the caption for the key and moves this filter's registration from its old
            ''' caption to the new one. If the caption is empty or belongs to another filter, the
            ''' first free m_DefaultCaption plus a two-digit number is taken and also becomes the
            ''' key; with the default prefix and ListFilter01 held by another filter, this filter
            ''' gets ListFilter02. Because AndAlso binds tighter than OrElse, an empty caption
            ''' always takes the generated path.
            ''' </summary>
            Friend Sub SetCaption()
                Dim oldCaption As String = m_CurrentCaption
                Dim newCaption As String = m_Filters.GetCaption(m_CaptionKey)

                If newCaption = "" OrElse m_Filters.ContainsName(newCaption) AndAlso m_Filters.GetFilter(newCaption) IsNot Me Then
                    Dim i As Integer = 1
                    newCaption = m_Filters.m_DefaultCaption & Format(i, "00")

                    While m_Filters.ContainsName(newCaption) AndAlso m_Filters.GetFilter(newCaption) IsNot Me
                        i += 1
                        newCaption = m_Filters.m_DefaultCaption & Format(i, "00")
                    End While

                    m_CurrentCaption = newCaption
                    m_CaptionKey = newCaption
                Else
                    m_CurrentCaption = newCaption
                End If

                ' The old name is removed before the new one is added, so re-registering the same
                ' name doesn't clash.
                If oldCaption <> "" Then
                    m_Filters.RemoveName(oldCaption)
                End If
                If m_CurrentCaption <> "" Then
                    m_Filters.AddName(m_CurrentCaption, Me)
                End If
            End Sub

            Public Sub WriteToStream(ByVal BWriter As BinaryWriter)
                ' Nothing is written as an empty string, since BinaryWriter rejects a null string.
                If m_Statement Is Nothing Then
                    BWriter.Write("")
                Else
                    BWriter.Write(m_Statement)
                End If

                If m_CaptionKey Is Nothing Then
                    BWriter.Write("")
                Else
                    BWriter.Write(m_CaptionKey)
                End If
            End Sub

            Public Sub ReadFromStream(ByVal BReader As BinaryReader, ByVal Version As Integer)
                m_Statement = BReader.ReadString()

                ' Before version 1 each filter stored 100 further strings after its statement;
                ' they are read and dropped, and no caption key is read.
                If Version < 1 Then
                    For i As Integer = 0 To 99
                        BReader.ReadString()
                    Next i
                Else
                    m_CaptionKey = BReader.ReadString()
                End If

                SetCaption()
            End Sub
        End Class

        Friend Sub New(ByVal TG As TreeGrid)
            m_TG = TG
        End Sub

        ''' <summary>
        ''' Add and Insert only set the back reference; the filter's name is registered when its
        ''' caption key is set or read.
        ''' </summary>
        Public Sub Add(ByVal Filter As ListFilter)
            Dim nIndex As Integer = m_Items.Add(Filter)
            CType(m_Items(nIndex), ListFilter).m_Filters = Me
        End Sub

        Public Sub Insert(ByVal Index As Integer, ByVal Filter As ListFilter)
            m_Items.Insert(Index, Filter)
            CType(m_Items(Index), ListFilter).m_Filters = Me
        End Sub

        ''' <summary>
        ''' Also frees the filter's name for reuse.
        ''' </summary>
        Public Sub Remove(ByVal Filter As ListFilter)
            m_Items.Remove(Filter)
            m_FilterNames.Remove(Filter.CurrentCaption)
        End Sub

        Public Sub Clear()
            For i As Integer = 0 To m_Items.Count - 1
                m_FilterNames.Remove(DirectCast(m_Items(i), ListFilter).CurrentCaption)
            Next i
            m_Items.Clear()
        End Sub

        ''' <summary>
        ''' Swaps the filter with its neighbour above; nothing happens for the first item or for one
        ''' not in the list.
        ''' </summary>
        Public Sub MoveUp(ByVal Filter As ListFilter)
            Dim nFilter As ListFilter, nIndex1 As Integer, nIndex0 As Integer

            nIndex1 = m_Items.IndexOf(Filter)
            If nIndex1 > 0 Then
                nIndex0 = nIndex1 - 1
                nFilter = Me(nIndex0)
                m_Items(nIndex1) = nFilter
                m_Items(nIndex0) = Filter
            End If
        End Sub

        ''' <summary>
        ''' Swaps the filter with its neighbour below; the last item stays where it is.
        ''' </summary>
        Public Sub MoveDown(ByVal Filter As ListFilter)
            Dim nFilter As ListFilter, nIndex0 As Integer, nIndex1 As Integer

            nIndex0 = m_Items.IndexOf(Filter)
            If nIndex0 < m_Items.Count - 1 Then
                nIndex1 = nIndex0 + 1
                nFilter = Me(nIndex1)
                m_Items(nIndex0) = nFilter
                m_Items(nIndex1) = Filter
            End If
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As ListFilter
            Get
                If Index >= 0 AndAlso Index < m_Items.Count Then
                    Return CType(m_Items(Index), ListFilter)
                Else
                    Throw New ArgumentException("index out of range")
                End If
            End Get
        End Property

        Public Sub WriteToStream(ByVal BWriter As BinaryWriter)
            ' Format version 3; reading only distinguishes versions below 1.
            BWriter.Write(3)
            BWriter.Write(m_Items.Count)

            For i As Integer = 0 To m_Items.Count - 1
                CType(m_Items(i), ListFilter).WriteToStream(BWriter)
            Next
        End Sub

        ''' <summary>
        ''' Replaces the current items; a negative count reads as none. Each filter registers its
        ''' name as it is read, so a later filter whose caption is already taken gets a generated
        ''' one.
        ''' </summary>
        Public Sub ReadFromStream(ByVal BReader As BinaryReader)
            Me.Clear()

            Dim Version As Integer = BReader.ReadInt32
            Dim nCount As Integer = BReader.ReadInt32
            If nCount < 0 Then nCount = 0

            For i As Integer = 0 To nCount - 1
                m_Items.Add(New ListFilter(Me))
                CType(m_Items(i), ListFilter).ReadFromStream(BReader, Version)
            Next i
        End Sub

        Friend Function GetCaption(ByVal Key As String) As String
            ' Captions come from the business item of the grid's container.
            Return m_TG.Container.BusinessItem.GetCaptionByKey(Key)
        End Function

        Friend Sub AddName(ByVal Name As String, ByVal Filter As ListFilter)
            m_FilterNames.Add(Name, Filter)
        End Sub

        Friend Sub RemoveName(ByVal Name As String)
            If ContainsName(Name) Then
                m_FilterNames.Remove(Name)
            End If
        End Sub

        Friend Function ContainsName(ByVal Name As String) As Boolean
            Return m_FilterNames.ContainsKey(Name)
        End Function

        ''' <summary>
        ''' Returns Nothing for an unregistered name.
        ''' </summary>
        Friend Function GetFilter(ByVal Name As String) As ListFilter
            Return CType(m_FilterNames.Item(Name), ListFilter)
        End Function
    End Class
End Namespace

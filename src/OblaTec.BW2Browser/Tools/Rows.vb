' Exposes the table's rows by visible position. Each visible position is mapped through
' m_T.SortOrder to an underlying row number, so the selection flags in m_RowInfos belong to that
' underlying row, not to the position. Row is a small handle holding a table and a visible index.
' Rows.Item creates a new one on each access.
Namespace Tools

    Public Class Rows
        Friend m_Table As Table

        Friend Sub New(ByVal Table As Table)
            m_Table = Table
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Table.RowCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Row
            Get
                Item = Nothing
                ' An out-of-range index returns Nothing instead of throwing. The range is checked
                ' against m_T.RowCount, the visible count.
                If Index >= 0 AndAlso Index <= m_Table.m_T.RowCount - 1 Then Item = New Row(m_Table, Index)
            End Get
        End Property

        Public Property Selected(ByVal RowIndex As Integer) As Boolean
            Get
                ' Selected has no range check, so a bad RowIndex throws from the array access.
                Return m_Table.m_T.m_RowInfos(m_Table.m_T.SortOrder(RowIndex)).Selected
            End Get
            Set(ByVal Value As Boolean)
                m_Table.m_T.m_RowInfos(m_Table.m_T.SortOrder(RowIndex)).Selected = Value
            End Set
        End Property

        ''' <summary>
        ''' New rows get underlying numbers after every existing row and are appended at the end of
        ''' the visible order. For example, with BaseRowCount 10, RowCount 7 and Count 2,
        ''' BaseRowCount becomes 12 and RowCount becomes 9. SortOrder(7) is set to 10 and
        ''' SortOrder(8) to 11.
        ''' </summary>
        Public Sub Add(Optional ByVal Count As Integer = 1)
            Dim i As Integer

            Dim oldrowcount As Integer = m_Table.m_T.BaseRowCount
            Dim visiblerowcount As Integer = m_Table.m_T.RowCount

            ' Capacity grows by exactly Count. Every column is resized to the new capacity before
            ' the row arrays are resized.
            m_Table.m_T.RowCapacity += Count
            For i = 0 To m_Table.m_T.ColumnCount - 1
                m_Table.m_T.Columns(i).SetCapacity(m_Table.m_T.RowCapacity)
            Next

            m_Table.m_T.BaseRowCount += Count
            ReDim Preserve m_Table.m_T.SortOrder(0 To m_Table.m_T.BaseRowCount - 1)
            ReDim Preserve m_Table.m_T.m_RowInfos(0 To m_Table.m_T.RowCapacity - 1)

            m_Table.m_T.RowCount += Count

            For i = 0 To Count - 1
                m_Table.m_T.SortOrder(i + visiblerowcount) = i + oldrowcount
            Next

            m_Table.m_ReverseSort = Nothing
        End Sub

        Public Sub ClearSelection()
            Dim i As Integer
            ' The loop covers all BaseRowCount rows, so rows hidden by filtering are deselected
            ' too.
            For i = 0 To m_Table.m_T.BaseRowCount - 1
                m_Table.m_T.m_RowInfos(i).Selected = False
            Next
        End Sub

    End Class

    Public Class Row
        Friend m_Table As Table
        ''' <summary>
        ''' m_Index is a visible position fixed at creation. After a re-sort, the same Row refers to
        ''' whatever underlying row now sits at that position.
        ''' </summary>
        Friend m_Index As Integer

        Friend Sub New(ByVal Table As Table, ByVal Index As Integer)
            m_Table = Table
            m_Index = Index
        End Sub

        Public Property Selected() As Boolean
            Get
                Return m_Table.m_T.m_RowInfos(m_Table.m_T.SortOrder(m_Index)).Selected
            End Get
            Set(ByVal Value As Boolean)
                m_Table.m_T.m_RowInfos(m_Table.m_T.SortOrder(m_Index)).Selected = Value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Dim i As Integer
            Dim s As String = ""
            For i = 0 To m_Table.Columns.Count - 1
                If i > 0 Then s &= "|"
                ' Each column's value is formatted and aligned, then joined with "|". For example,
                ' two columns give "a|b".
                s &= m_Table.Columns.FormatAndAlign(i, m_Table.GetValue(m_Index, i))
            Next
            Return s
        End Function

    End Class
End Namespace

' Builds the ordered list of sort keys in m_T.SortFields, one SortkeyStructure per Add call, with
' earlier keys first. Adding only records keys. Sort passes them to the table's Sort to be
' applied. The name overload resolves the column to an index and calls the index overload, so both
' overloads share its range check and data-type rules.
Namespace Tools
    Public Class SortIndexes
        Private m_Table As Table

        Friend Sub New(ByRef Table As Table)
            m_Table = Table
        End Sub

        Public Sub Add(ByVal ColumnName As String, Optional ByVal Descending As Boolean = False, Optional ByVal SortByDatatype As SortAsDataTypes = SortAsDataTypes.asNormal)
            ' The Columns default property is used here as a Boolean test for the name. A False
            ' result throws before any lookup.
            If Not m_Table.Columns(ColumnName) Then Throw New ArgumentException("invalid columnname")
            Add(m_Table.Columns.Column(ColumnName).Index, Descending, SortByDatatype)
        End Sub

        Public Sub Add(ByVal ColumnIndex As Integer, Optional ByVal Descending As Boolean = False, Optional ByVal SortByDatatype As SortAsDataTypes = SortAsDataTypes.asNormal)
            If ColumnIndex < 0 OrElse ColumnIndex > m_Table.Columns.Count - 1 Then Throw New ArgumentException("index out of range")
            With m_Table.m_T
                ' There is no Nothing check here, unlike Filters.Add, so SortFields must already
                ' be an array, as Clear leaves it. Adding the same column twice gives two keys;
                ' Exists can be checked first.
                ReDim Preserve .SortFields(0 To .SortFields.GetUpperBound(0) + 1)
                With .SortFields(.SortFields.GetUpperBound(0))
                    .Index = ColumnIndex
                    .Desc = Descending
                    ' Integer, Boolean and Date columns always sort as asNormal, ignoring the
                    ' caller's SortByDatatype. Every other type keeps the value passed in.
                    Select Case m_Table.Columns.Column(ColumnIndex).DataType
                        Case BW2Global.DataTypeEnum.tShort, BW2Global.DataTypeEnum.tInteger, BW2Global.DataTypeEnum.tLong
                            .SortByDatatype = SortAsDataTypes.asNormal
                        Case BW2Global.DataTypeEnum.tBoolean, BW2Global.DataTypeEnum.tDate
                            .SortByDatatype = SortAsDataTypes.asNormal
                        Case Else
                            .SortByDatatype = SortByDatatype
                    End Select
                End With
            End With
        End Sub

        Public Sub Clear()
            m_Table.m_T.SortFields = New SortkeyStructure() {}
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Table.m_T.SortFields.Length
            End Get
        End Property

        Public Function Exists(ByVal ColumnIndex As Integer) As Boolean
            Dim i As Integer
            ' A linear search over the current keys, matching on column index only.
            For i = 0 To m_Table.m_T.SortFields.GetUpperBound(0)
                If m_Table.m_T.SortFields(i).Index = ColumnIndex Then Return True
            Next
            Return False
        End Function

        Public Sub Sort()
            m_Table.Sort()
        End Sub

    End Class
End Namespace

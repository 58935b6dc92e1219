' Builds the list of row filters kept on the table's inner m_T object, appending one
' FilterStructure for each Add call that passes its checks. Add, Clear and FilterOR only change
' the stored filter state. Filter is what hands that state to DoFiltering, so callers add every
' condition and set FilterOR before calling Filter.
Namespace Tools
    Public Class Filters
        Private m_Table As Table

        Friend Sub New(ByVal Table As Table)
            m_Table = Table
        End Sub

        Public Sub Add(ByVal ColumnIndex As Integer, ByVal [Operator] As FilterOperator, ByVal Value As Object, Optional ByVal Complement As Boolean = False, Optional ByVal UseValueFormat As Boolean = False)

            ' Index -1 passes this check and also skips the data-type checks below. Any other
            ' value outside 0..ColumnCount-1 throws.
            If ColumnIndex < -1 OrElse ColumnIndex > m_Table.m_T.ColumnCount - 1 Then Throw New ArgumentException("columnindex out of range !")

            ' An operator not allowed for the column's type makes Add return silently, with
            ' nothing stored and no error. Boolean and Date columns take only equal. Numeric and
            ' string columns take only the three like operators.
            If ColumnIndex <> -1 Then
                Select Case m_Table.m_T.Columns(ColumnIndex).DataType
                    Case BW2Global.DataTypeEnum.tBoolean, BW2Global.DataTypeEnum.tDate
                        If Not [Operator] = FilterOperator.equal Then Exit Sub
                    Case BW2Global.DataTypeEnum.tDecimal, BW2Global.DataTypeEnum.tDouble, BW2Global.DataTypeEnum.tShort, BW2Global.DataTypeEnum.tInteger, BW2Global.DataTypeEnum.tLong, BW2Global.DataTypeEnum.tString
                        If [Operator] <> FilterOperator.likebegin AndAlso [Operator] <> FilterOperator.likemid AndAlso [Operator] <> FilterOperator.likeend Then Exit Sub
                End Select
            End If

            ' Like values are normalised. They are lower-cased invariantly, trimmed of '*' and
            ' then of '%'. For example, "*%Abc*" gives "%abc" and then "abc". Because the trims
            ' run in that order, "%*abc" gives "*abc". A Nothing value makes ToLower throw
            ' NullReferenceException.
            If [Operator] = FilterOperator.likebegin OrElse [Operator] = FilterOperator.likeend OrElse [Operator] = FilterOperator.likemid Then
                Value = CType(Value, String).ToLower(System.Globalization.CultureInfo.InvariantCulture)
                Value = CType(Value, String).Trim("*".ToCharArray)
                Value = CType(Value, String).Trim("%".ToCharArray)
                Value = TextConverter.CleanText(CType(Value, String))
            End If
            Dim newFilter As FilterStructure = New FilterStructure
            newFilter.Value = Value
            newFilter.Index = ColumnIndex
            newFilter.Operator = [Operator]
            newFilter.Complement = Complement
            newFilter.UseValueFormat = UseValueFormat

            ' A Nothing list is replaced by an empty array, whose upper bound is -1. The ReDim
            ' then grows it to one slot (0 To 0), so each filter is appended after earlier ones.
            If m_Table.m_T.Filters Is Nothing Then m_Table.m_T.Filters = New FilterStructure() {}
            ReDim Preserve m_Table.m_T.Filters(0 To m_Table.m_T.Filters.GetUpperBound(0) + 1)
            m_Table.m_T.Filters(m_Table.m_T.Filters.GetUpperBound(0)) = newFilter
        End Sub

        Public Sub Clear()
            ' Clear sets an empty array rather than Nothing. Count and Add handle both states.
            m_Table.m_T.Filters = New FilterStructure() {}
            If m_Table.m_T.FilterIndexes IsNot Nothing Then
                m_Table.m_T.FilterIndexes.Clear()
            End If
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                If m_Table.m_T.Filters Is Nothing Then Return 0
                Return m_Table.m_T.Filters.Length
            End Get
        End Property

        Public Property FilterOR() As Boolean
            Get
                Return m_Table.m_T.FiltersOR
            End Get
            Set(ByVal Value As Boolean)
                m_Table.m_T.FiltersOR = Value
            End Set
        End Property

        Public Sub Filter()
            ' The cached m_ReverseSort is discarded before refiltering. Rows.Add does the same
            ' after it changes SortOrder.
            m_Table.m_ReverseSort = Nothing
            m_Table.m_T.DoFiltering()
        End Sub

    End Class
End Namespace

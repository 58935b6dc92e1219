' Wraps one column slot of a Table as a public view. A Column holds only its owning Columns
' collection, its slot index and its name. Every other property reads or writes the
' ColumnStructure at m_Columns.m_Table.m_T.Columns(m_Index) directly. Columns creates these
' objects and must keep m_Index in step with the slot, which its Delete does by renumbering them.
' Translation settings are stored in the slot and then applied to rows 0 to BaseRowCount - 1
' through the table structure's TranslateColumn, while Value works on the table's current row.
Imports OblaTec.BW2Global

Namespace Tools

    Public Class Column

        ''' <summary>
        ''' Back-reference to the owning collection; every property reaches the table and its column
        ''' array through it.
        ''' </summary>
        Friend m_Columns As Columns
        ''' <summary>
        ''' Position of this column's slot in the table's column array; Columns sets it after
        ''' construction and rewrites it when an earlier column is deleted.
        ''' </summary>
        Friend m_Index As Integer
        Friend m_Name As String

        ''' <summary>
        ''' We create the column from the columns object
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByRef Cols As Columns)
            m_Columns = Cols
        End Sub

        Public ReadOnly Property IsIndexed() As Boolean
            Get
                ' True when the table reports any index usage for this column; Columns.Delete uses
                ' this to decide whether the table index must be cleared.
                Return m_Columns.m_Table.IndexGetColumnUsage(m_Index) IsNot Nothing
            End Get
        End Property

        Public Sub Translate(ByVal TranslateFormat As String, ByVal Translation As String, Optional ByVal FullTranslateStatement As String = "")
            ' Only related (Translate) columns take new settings; on any other column the call
            ' does nothing and raises no error.
            If m_Columns.m_Table.m_T.Columns(m_Index).RelationType = RelationTypeEnum.Translate Then
                m_Columns.m_Table.m_T.Columns(m_Index).TranslateFormat = TranslateFormat
                m_Columns.m_Table.m_T.Columns(m_Index).Translation = Translation
                m_Columns.m_Table.m_T.Columns(m_Index).FullTranslateStatement = FullTranslateStatement
                ' Re-runs the translation over every base row, 0 to BaseRowCount - 1, so existing
                ' cells reflect the new format and statement.
                m_Columns.m_Table.m_T.TranslateColumn(m_Index, 0, m_Columns.m_Table.m_T.BaseRowCount - 1, m_Columns.m_Table)
            End If
        End Sub

        Public Sub Retranslate()
            ' Unlike Translate, this runs whatever the relation type, using the settings already
            ' stored in the slot.
            m_Columns.m_Table.m_T.TranslateColumn(m_Index, 0, m_Columns.m_Table.m_T.BaseRowCount - 1, m_Columns.m_Table)
        End Sub

        Public ReadOnly Property Index() As Integer
            Get
                Return m_Index
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property DataType() As DataTypeEnum
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).DataType
            End Get
        End Property

        Public ReadOnly Property IDColumn() As Boolean
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).IDColumn
            End Get
        End Property

        Public ReadOnly Property IsRelated() As Boolean
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).RelationType = RelationTypeEnum.Translate
            End Get
        End Property

        Public ReadOnly Property IsTranslated() As Boolean
            Get
                ' Wider than IsRelated: extracted-stream columns also count as translated, even
                ' though they have no Translate relation.
                Return m_Columns.m_Table.m_T.Columns(m_Index).RelationType = RelationTypeEnum.Translate OrElse m_Columns.m_Table.m_T.Columns(m_Index).IsExtractedStream
            End Get
        End Property

        Public ReadOnly Property Translation() As String
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).Translation
            End Get
        End Property

        Public Property TranslateFormat() As String
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).TranslateFormat
            End Get
            Set(ByVal value As String)
                m_Columns.m_Table.m_T.Columns(m_Index).TranslateFormat = value
            End Set
        End Property

        Public ReadOnly Property TranslatedFrom() As Integer
            Get
                ' Index of the parent column; AddRelated, RefreshRelated and Delete's re-parenting
                ' set it, otherwise it keeps the Integer default 0.
                Return m_Columns.m_Table.m_T.Columns(m_Index).Parent
            End Get
        End Property

        Public Property Value() As Object
            Get
                ' Reads the cell at the table's current row, so moving the table to another row
                ' changes what this returns.
                Return m_Columns.m_Table.GetValue(m_Columns.m_Table.CurrentRowIndex, m_Index)
            End Get
            Set(ByVal value As Object)
                m_Columns.m_Table.SetValue(m_Columns.m_Table.CurrentRowIndex, m_Index, value)
            End Set
        End Property

        Public Property ValueFormat() As String
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).ValueFormat
            End Get
            Set(ByVal value As String)
                m_Columns.m_Table.m_T.Columns(m_Index).ValueFormat = value
            End Set
        End Property

        Public Property FullTranslateStatement() As String
            Get
                Return m_Columns.m_Table.m_T.Columns(m_Index).FullTranslateStatement
            End Get
            Set(ByVal value As String)
                m_Columns.m_Table.m_T.Columns(m_Index).FullTranslateStatement = value
            End Set
        End Property

        Public Function GetTranslated() As Integer
            ' Scans this column's children for one whose Translation text equals this column's
            ' name, ignoring case, and returns that child's column index. It returns -1 when there
            ' are no children or no match. Only the first ChildCount entries of Children are read.
            If m_Columns.m_Table.m_T.Columns(m_Index).ChildCount > 0 Then
                With m_Columns.m_Table.m_T.Columns(m_Index)
                    For i As Integer = 0 To .ChildCount - 1
                        If String.Equals(m_Columns.m_Table.m_T.Columns(.Children(i)).Translation, .Name, StringComparison.InvariantCultureIgnoreCase) Then
                            Return .Children(i)
                        End If
                    Next
                End With
            End If
            Return -1
        End Function

    End Class

End Namespace

' Declares the Chart control's nested types: display and edit-mode enums, position-and-size
' structures for the background and drawing area, a holder of names and formats, and tree-walking
' helpers on Nodes.Node. The Node helpers read parent, child and sibling links from the owning
' Nodes array to step through the tree in depth-first pre-order. They return -1 when no node
' follows or precedes.
Option Explicit On
Option Strict Off

Namespace Controls

    Partial Public Class Chart
        Inherits Forms.Control
        Implements Forms.IFilterableControl

        Public Enum Style As Byte

            Normal
            TimeScale

        End Enum

        Friend Structure BGInfo

            Friend m_Pos As Point
            Friend m_Size As Size
            Friend m_Brush As SolidBrush
            Friend m_InnerBrush As SolidBrush

        End Structure

        Friend Enum EditModeType

            Fill = 1
            Change = 2

        End Enum

        Friend Structure DrawAreaInfo

            Friend m_Pos As Point
            Friend m_Size As Size

        End Structure

        ''' <summary>
        ''' Pairs an internal name with a format string for the X values, the legend entries and the
        ''' plotted values.
        ''' </summary>
        Private Structure Holder

            Friend XInternalName As String
            Friend XTransFormat As String
            Friend LegendInternalName As String
            Friend LegendTransFormat As String
            Friend ValueInternalName As String
            Friend ValueTransFormat As String

        End Structure

        Partial Friend Class Nodes
            Implements IComparer

            Partial Friend Structure Node

                ''' <summary>
                ''' Returns the first child if there is one, otherwise the next sibling, otherwise
                ''' climbs the ancestors until one has a later sibling. Example: take a leaf that is
                ''' the last child of a node, where that node is the second of three children. The
                ''' climb stops one level up and returns the third child.
                ''' </summary>
                Friend Function GetNext() As Integer

                    If m_ChildCount > 0 Then Return m_Children(0)
                    If m_ParentIndex > 0 AndAlso m_Nodes.m_Nodes(m_ParentIndex).m_ChildCount - 1 > m_ParentChildIndex Then Return m_Nodes.m_Nodes(m_ParentIndex).m_Children(m_ParentChildIndex + 1)
                    If m_ParentIndex < 0 Then Return -1
                    Dim ID As Integer = m_ParentIndex
                    Dim ChildID As Integer = m_Nodes.m_Nodes(ID).m_Children(m_ParentChildIndex)
                    Do While ID >= 0
                        ' The climb stops once ID has a child after ChildID, or once ChildID
                        ' reaches index 0.
                        If m_Nodes.m_Nodes(ID).m_ChildCount - 1 > m_Nodes.m_Nodes(ChildID).m_ParentChildIndex OrElse ChildID <= 0 Then Exit Do
                        ID = m_Nodes.m_Nodes(ID).m_ParentIndex
                        ChildID = m_Nodes.m_Nodes(ChildID).m_ParentIndex
                    Loop
                    If ChildID <= 0 Then Return -1
                    Return m_Nodes.m_Nodes(ID).m_Children(m_Nodes.m_Nodes(ChildID).m_ParentChildIndex + 1)

                End Function

                ''' <summary>
                ''' Returns the previous sibling's deepest last descendant, or the parent when this
                ''' node is a first child. Index 0 has no predecessor.
                ''' </summary>
                Friend Function GetPrevious() As Integer

                    If m_ParentChildIndex > 0 Then
                        Dim ChildIndex As Integer = m_Nodes.m_Nodes(m_ParentIndex).m_Children(m_ParentChildIndex - 1)
                        Do While m_Nodes.m_Nodes(ChildIndex).m_ChildCount <> 0
                            ChildIndex = m_Nodes.m_Nodes(ChildIndex).m_Children(m_Nodes.m_Nodes(ChildIndex).m_ChildCount - 1)
                        Loop
                        Return ChildIndex
                    End If
                    If m_Index > 0 Then Return m_ParentIndex
                    Return -1

                End Function

            End Structure

        End Class

    End Class
End Namespace

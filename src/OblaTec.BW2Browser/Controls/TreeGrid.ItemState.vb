Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Controls

    ' The read and locked marks of the grid rows, kept in two internal Boolean columns of the
    ' grid table, and the business object of a row.
    Partial Public Class TreeGrid

#Region "Item read"

        ''' <summary>
        ''' Adds the read column (if missing) and fills it from the user's read cache. EditItem is
        ''' the grid editor the option was switched on in, or Nothing.
        ''' </summary>
        Friend Sub AddItemRead(ByVal EditItem As BusinessItem)
            If m_Table Is Nothing Then Return
            If Not m_Table.Columns(m_MarkItemAsReadColumnName) Then
                m_Table.Columns.Add(m_MarkItemAsReadColumnName, DataTypeEnum.tBoolean)
            End If
            If Not m_Table.Columns(m_IDColumn) Then Return
            For row As Integer = 0 To m_Table.RowCount - 1
                UpdateItemRead(CLng(m_Table.GetValue(row, m_IDColumn)), row)
            Next
        End Sub

        ''' <summary>
        ''' Removes the read column. Returns True (the option may always be switched off).
        ''' </summary>
        Friend Function RemoveItemRead(ByVal EditItem As BusinessItem) As Boolean
            If m_Table IsNot Nothing AndAlso m_Table.Columns(m_MarkItemAsReadColumnName) Then
                m_Table.Columns.Delete(m_Table.Columns.Column(m_MarkItemAsReadColumnName))
            End If
            InvalidateDisplay()
            Return True
        End Function

        ''' <summary>
        ''' Writes the read state of item ID (from the user's read cache) into row RowIndex.
        ''' </summary>
        Friend Sub UpdateItemRead(ByVal ID As Long, ByVal RowIndex As Integer)
            If m_Table Is Nothing OrElse RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then Return
            If Not m_Table.Columns(m_MarkItemAsReadColumnName) Then Return
            m_Table.SetValue(RowIndex, m_MarkItemAsReadColumnName, ID <> 0 AndAlso m_Portal.IsItemRead(ID))
        End Sub

        ''' <summary>
        ''' Marks the items as read or unread for the user (stored on the server) and updates
        ''' their rows.
        ''' </summary>
        Friend Sub UpdateItemRead(ByVal IDs() As Long, ByVal AsRead As Boolean)
            If IDs Is Nothing Then Return
            For Each ID As Long In IDs
                If ID = 0 Then Continue For
                m_Portal.IsItemRead(ID) = AsRead
                If m_Table IsNot Nothing AndAlso m_Table.Columns(m_IDColumn) Then
                    UpdateItemRead(ID, m_Table.GetRowIndex(ID, m_IDColumn))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Marks the item of row RowIndex as read or unread and updates the row.
        ''' </summary>
        Friend Sub UpdateItemRead(ByVal RowIndex As Integer, ByVal AsRead As Boolean)
            If m_Table Is Nothing OrElse RowIndex < 0 OrElse RowIndex >= m_Table.RowCount Then Return
            If Not m_Table.Columns(m_IDColumn) Then Return
            Dim ID As Long = CLng(m_Table.GetValue(RowIndex, m_IDColumn))
            If ID = 0 Then Return
            m_Portal.IsItemRead(ID) = AsRead
            UpdateItemRead(ID, RowIndex)
        End Sub

#End Region

#Region "Item locked"

        ''' <summary>
        ''' Adds the locked column (if missing) and fills it.
        ''' </summary>
        Friend Sub AddItemLocked(ByVal EditItem As BusinessItem)
            If m_Table Is Nothing Then Return
            If Not m_Table.Columns(m_ItemLockedColumnName) Then
                m_Table.Columns.Add(m_ItemLockedColumnName, DataTypeEnum.tBoolean)
            End If
            SetItemLockedValuesIntoTable()
            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Removes the locked column. Returns True (the option may always be switched off).
        ''' </summary>
        Friend Function RemoveItemLocked(ByVal EditItem As BusinessItem) As Boolean
            If m_Table IsNot Nothing AndAlso m_Table.Columns(m_ItemLockedColumnName) Then
                m_Table.Columns.Delete(m_Table.Columns.Column(m_ItemLockedColumnName))
            End If
            InvalidateDisplay()
            Return True
        End Function

        ''' <summary>
        ''' Writes for every row whether its item is locked by another session.
        ''' </summary>
        Friend Sub SetItemLockedValuesIntoTable()
            If m_Table Is Nothing OrElse Not m_Table.Columns(m_ItemLockedColumnName) OrElse Not m_Table.Columns(m_IDColumn) Then Return
            For row As Integer = 0 To m_Table.RowCount - 1
                Dim ID As Long = CLng(m_Table.GetValue(row, m_IDColumn))
                m_Table.SetValue(row, m_ItemLockedColumnName, ID <> 0 AndAlso m_Portal.IsLocked(ID))
            Next
        End Sub

#End Region

        ''' <summary>
        ''' The business object ID of item ID: from the BOID column of its row when the grid has
        ''' one, otherwise the grid's own business object (0 for a group or an unknown item).
        ''' </summary>
        Public Function GetBOID(ByVal ID As Long) As Long
            If ID = 0 Then Return 0
            If m_Table IsNot Nothing AndAlso m_BOIDColumn <> "" AndAlso m_Table.Columns(m_BOIDColumn) AndAlso m_Table.Columns(m_IDColumn) Then
                Dim row As Integer = m_Table.GetRowIndex(ID, m_IDColumn)
                If row >= 0 AndAlso row < m_Table.RowCount Then
                    Dim v As Object = m_Table.GetValue(row, m_BOIDColumn)
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CLng(v)
                End If
            End If
            Dim boi As BusinessObjectInfo = TryCast(DefaultBusinessObjectInfo, BusinessObjectInfo)
            If boi IsNot Nothing Then Return boi.ID
            Return 0
        End Function

    End Class

End Namespace

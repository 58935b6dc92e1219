' Wraps the attachment array held on a BusinessItem in a Hashtable keyed by attachment ID, handing
' out Attachment objects that read their fields live from that array by index. Fill loads rows
' through the application's AttachmentManager into the array, then FillHashtable rebuilds the
' lookup. After a load, add or delete, the array is copied to every other open BusinessItem with
' the same ID and their tables are rebuilt. Because each Attachment depends on its index, the
' array and the table must be refreshed together.
Imports OblaTec.BW2Browser.Application

Namespace BusinessObjects
Public Class Attachments
    Implements IDisposable

	Private m_Item As BusinessItem
	Private m_Attachments As New Hashtable
	''' <summary>
	''' Set once Fill has run. UpdateOnDemand reloads only collections that were already loaded.
	''' </summary>
	Private m_filled As Boolean = False

	Public Event AttachmentAdded()
	Public Event AttachmentDeleted()

	Friend Sub New(ByVal BusinessItem As OblaTec.Bw2Browser.BusinessObjects.BusinessItem)
		m_Item = BusinessItem
	End Sub

	Friend Sub Dispose()
		m_Item = Nothing
		m_Attachments.Clear()
		m_Attachments = Nothing
	End Sub
	Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
		Me.Dispose()
	End Sub
	''' <summary>
	''' Builds a new table so that IDs no longer in the array drop out. Existing Attachment objects
	''' are reused and re-indexed, so references callers hold stay valid; e.g. after the entry at
	''' index 0 goes, ID 9 moves from index 1 to 0. A repeated ID in the array makes ht.Add throw.
	''' </summary>
	Friend Sub FillHashtable()
		Dim ht As New Hashtable, t As Attachment
		For i As Integer = 0 To m_Item.m_Attachments.GetUpperBound(0)
			If m_Attachments.ContainsKey(m_Item.m_Attachments(i).ID) Then
				t = m_Attachments(m_Item.m_Attachments(i).ID)
				t.m_Index = i
			Else
				t = New Attachment(m_Item, i)
			End If
			ht.Add(t.ID, t)
		Next
		m_Attachments = ht
	End Sub

	''' <summary>
	''' Raises AttachmentDeleted only on the open items whose RemoveInternal reported a removal.
	''' </summary>
	Public Shared Sub NotifyAttachmentDetached(ByVal Application As OblaTec.BW2Browser.Application, ByVal parentID As Long, ByVal attachmentID As Long)
		Dim bis() As BusinessItem = Application.BusinessItems().OpenBusinessItems(parentID)
		For i As Integer = 0 To bis.GetUpperBound(0)
			If bis(i).Attachments.RemoveInternal(attachmentID) Then
				bis(i).Attachments.RaiseDeleted()
			End If
		Next
	End Sub
	''' <summary>
	''' Returns False when the ID is unknown here. Otherwise it drops the table entry and returns
	''' whatever DeleteAttachmentInternal reports; the caller's FillHashtable then rebuilds from the
	''' array.
	''' </summary>
	Private Function RemoveInternal(ByVal attachmentID As Long) As Boolean
		If m_Attachments.ContainsKey(attachmentID) Then
			m_Attachments.Remove(attachmentID)

			Return m_Item.DeleteAttachmentInternal(attachmentID)
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Skips m_Item by reference and gives each other instance its own new array, not a shared one.
	''' Those instances rebuild their tables but raise no events.
	''' </summary>
	Private Sub RefreshAllItemAttachments()
		Dim bis() As BusinessItem = m_Item.Application.BusinessItems.OpenBusinessItems(m_Item.ID)
		For i As Integer = 0 To bis.GetUpperBound(0)
			If Not bis(i) Is m_Item Then
				Dim DetachmentList(m_Item.m_Attachments.GetUpperBound(0)) As BusinessItem.AttachmentStruct
				For x As Integer = 0 To DetachmentList.GetUpperBound(0)
					DetachmentList(x) = m_Item.m_Attachments(x)
				Next
				bis(i).m_Attachments = DetachmentList
				bis(i).m_AttachmentsColl.FillHashtable()
			End If
		Next
	End Sub
	''' <summary>
	''' The rebuild comes first so handlers see the current Count; propagation to other instances
	''' follows the event.
	''' </summary>
	Friend Sub RaiseAdded()
		FillHashtable()
        RaiseEvent AttachmentAdded()
		RefreshAllItemAttachments()
	End Sub
	Friend Sub RaiseDeleted()
		FillHashtable()
        RaiseEvent AttachmentDeleted()
		RefreshAllItemAttachments()
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Return m_Attachments.Count
		End Get
	End Property
	Public Sub Fill()
		Me.Fill(m_Item.Portal.GetTable(m_Item.Application.FileManager.AttachmentManager.OnGetAttachedItemsSQL(m_Item.ID, m_Item.BusinessObject)))
    End Sub

    ''' <summary>
    ''' With zero rows, ReDim (-1) yields an empty array, and AttachmentAdded is still raised.
    ''' Unlike RaiseAdded, this path propagates to other instances before raising the event.
    ''' </summary>
    Private Sub Fill(ByVal tatt As Tools.Table)

        m_filled = True

	    ReDim m_Item.m_Attachments(tatt.RowCount - 1)
	    For i As Integer = 0 To tatt.RowCount - 1
	        m_Item.m_Attachments(i) = New BusinessItem.AttachmentStruct()
	        m_Item.Application.FileManager.AttachmentManager.OnSetAttachedItem(m_Item.m_Attachments(i), tatt, i)
	    Next
	    FillHashtable()
	    RefreshAllItemAttachments()
	    RaiseEvent AttachmentAdded()
	End Sub

	Public Sub UpdateOnDemand()
	    If m_filled Then
	        Fill()
	    End If

	End Sub

	''' <summary>
	''' Index is a position in the array, resolved through its ID to the cached object; an
	''' out-of-range index or a missing ID returns Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal Index As Integer) As Attachment
		Get
            If Index > -1 AndAlso Index < m_Item.m_Attachments.Length Then
                If m_Attachments.ContainsKey(m_Item.m_Attachments(Index).ID) Then
                    Return DirectCast(m_Attachments(m_Item.m_Attachments(Index).ID), Attachment)
                End If
            End If
		End Get
	End Property
	Public Function GetItem(ByVal ID As Long) As Attachment
        If m_Attachments.ContainsKey(ID) Then
			Return DirectCast(m_Attachments(ID), Attachment)
		End If

	End Function

#Region " Async-Methoden "
	''' <summary>
	''' Only the table query runs on the thread pool. Fill, with its array changes and event, runs
	''' after the Await, on the captured context when one exists.
	''' </summary>
	Public Async Function FillAsync() As Task
		Dim tatt = Await Task.Run(Function() m_Item.Portal.GetTable(m_Item.Application.FileManager.AttachmentManager.OnGetAttachedItemsSQL(m_Item.ID, m_Item.BusinessObject)))
		Fill(tatt)
	End Function
#End Region

End Class

<DebuggerStepThrough> _
Public Class Attachment
	Friend m_Item As BusinessItem
	Friend m_Index As Integer
	Friend Sub New(ByVal BusinessItem As BusinessItem, ByVal Index As Integer)
		m_Item = BusinessItem
		m_Index = Index
	End Sub

	Public ReadOnly Property ID() As Long
		Get
			Return m_Item.m_Attachments(m_Index).ID
		End Get
	End Property
	Public ReadOnly Property BOID() As Long
		Get
			Return m_Item.m_Attachments(m_Index).BOID
		End Get
	End Property
	Public ReadOnly Property Name() As String
		Get
			Return m_Item.m_Attachments(m_Index).Name
		End Get
	End Property
	Public ReadOnly Property Extension() As String
		Get
			Return m_Item.m_Attachments(m_Index).Extension
		End Get
	End Property
	Public ReadOnly Property IsLinkedDocument() As Boolean
		Get
			Return m_Item.m_Attachments(m_Index).IsLinkedDocument
		End Get
	End Property
	Public ReadOnly Property IsArchived() As Boolean
		Get
			Return m_Item.m_Attachments(m_Index).IsArchived
		End Get
	End Property

	''' <summary>
	''' On failure the exception is traced and the function returns Nothing.
	''' </summary>
	Public Function GetBytes() As Byte()
		Try
			Return m_Item.GetAttachmentBytes(ID)
		Catch ex As Exception
			m_Item.m_Portal.m_Trace.BW2Trace(ex, Me)
		End Try
	End Function
	Public Function GetFileCopy() As String
		Try
			Return m_Item.GetAttachmentCopy(ID)
		Catch ex As Exception
			m_Item.m_Portal.m_Trace.BW2Trace(ex, Me)
		End Try
		Return ""

	End Function
	''' <summary>
	''' Has no Catch, so exceptions reach the caller.
	''' </summary>
	Public Sub SaveCopyAs(ByVal filename As String)
		m_Item.SaveAttachmentCopyAs(ID, filename)
	End Sub

End Class

End Namespace

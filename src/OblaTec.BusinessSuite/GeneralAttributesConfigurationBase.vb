' Reacts to server updates of one fixed business object type while the form is visible: it finds
' the row in the general-attributes tree grid that refers to the updated item, invalidates that
' row by the grid's own ID, and sets m_NeedsRefresh.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms

Public MustInherit Class GeneralAttributesConfigurationBase
	Inherits BusinessSuiteBase

	Protected m_NeedsRefresh As Boolean = False
	Protected m_AttributesDropped As Boolean = False

	Protected Overrides Sub OnServerEventItemUpdated(ByVal ItemID As Long, ByVal boi As BW2Browser.Infos.BusinessObjectInfo)
		MyBase.OnServerEventItemUpdated(ItemID, boi)
		If Visible AndAlso boi.GUID = "e40702f6-b281-4f91-8d03-0a8442b61b6f" Then
			Try
				Dim grid As TreeGrid = CType(Host.Control("TGGeneralAttributes"), TreeGrid)
				' A negative index means no row refers to this item, so nothing is invalidated and
				' the flag keeps its value; lookup errors are logged, not raised.
				Dim ri As Integer = grid.InnerTable.GetRowIndex(ItemID, "ItemAttribute_Attribute_ID")
				If ri >= 0 Then
					grid.InvalidateRow(CLng(grid.InnerTable.GetValue(ri, grid.IDColumn)))
					m_NeedsRefresh = True
				End If
			Catch ex As System.Exception
				Portal.Trace.Log(ex, Me)
			End Try
		End If
	End Sub

End Class

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls

''' <summary>
''' When ItemAlias_First_Item_ID changes while the item is visible, reloads the TreeGridDetail tree
''' grid so it shows data for the newly chosen item.
''' </summary>
Public Class ItemAlias
	Inherits BusinessSuiteBase

	Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
		If sender.Name = "ItemAlias_First_Item_ID" AndAlso Visible Then
			CType(Host.Control("TreeGridDetail"), TreeGrid).RefreshData()
		End If
	End Sub

End Class

' Delete hook for a VAT transfer. If an electronic VAT declaration references the transfer, the
' user must confirm. Any answer other than OK aborts the delete with BW2CancelledByUserException.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Financials
    Public Class VATAccountingDocument
		Inherits BusinessSuiteBase

		Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
			Dim tblVATDeclarations As OblaTec.BW2Browser.Tools.Table = BOI.Portal.GetTableNoCacheUpdate("SELECT ElectronicVatDeclaration_ID FROM terpElectronicVatDeclarations WHERE ElectronicVatDeclaration_FinancialTransfer_ID = " & ItemID)
			If tblVATDeclarations.RowCount > 0 Then
			    ' When no business item triggered the delete, the application's start item asks
			    ' the question.
			    Dim owner As BusinessItem = If(DeleteInfo.GetCallingBusinessItem(), DeleteInfo.Portal.Application.StartItem)
				' Cancel is the default result, so a dismissed prompt also aborts the delete.
				If owner.Ask(Of OblaTec.BW2Browser.IInteractive)(OkCancelResult.Cancel, "VATAccountingWitheVATDeleteConfirmation", "Prime") <> OkCancelResult.OK Then
					Throw New BW2CancelledByUserException
				End If
			End If
		End Sub
	End Class
End Namespace

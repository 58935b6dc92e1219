' Holds the form logic for a tax code. Two callable actions set the tax type dimension by
' resolving a fixed item GUID to its ID. The Quota field is editable only when the tax type equals
' the item set by SetTaxTypeInputTax, and this is re-checked on layout and whenever the tax type
' changes. Property changes keep TaxOnly from being true unless IsInclusive is also true. Before
' saving, the code blocks edits to tax-relevant fields once the code is in use, checks company
' security, and rejects a non-zero percent combined with a non-zero acquisition tax percent.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Constants
Imports OblaTec.BW2Browser.Controls

Namespace Financials
	Public Class TaxCode
        Inherits BusinessSuiteBase

#Region "BusinessFunctions"
        ''' <summary>
        ''' The tax type is stored as the item ID found for this GUID, not as the GUID itself.
        ''' </summary>
        <CallableAction()> _
        Sub SetTaxTypeSalesTax()
            Properties("Taxcode_TaxType_Dimension_ID").Value = Portal.GetItemIDbyGUID("0723cf57-8da7-4be5-b6e0-fc265fb0cd37")
        End Sub

        <CallableAction()> _
        Sub SetTaxTypeInputTax()
            Properties("Taxcode_TaxType_Dimension_ID").Value = Portal.GetItemIDbyGUID("c4c33a16-8ff9-4ad8-a424-e76b7c519f86")
        End Sub
#End Region

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Running this on layout makes the Quota lock match the loaded tax type before any
            ' edit happens.
            SetReadOnlyQuota()
		End Sub

		Private Sub SetReadOnlyQuota()
			If CLng(Properties("Taxcode_TaxType_Dimension_ID").Value) = Portal.GetItemIDbyGUID("c4c33a16-8ff9-4ad8-a424-e76b7c519f86") Then
				Properties("Taxcode_Quota").ReadOnly = False
			Else
				Properties("Taxcode_Quota").ReadOnly = True
			End If
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				' Clearing IsInclusive also clears TaxOnly, and setting TaxOnly also sets
				' IsInclusive. Either way, TaxOnly can only be true together with IsInclusive.
				Case "Taxcode_IsInclusive"
					If Not CBool(sender.Value) Then
						Properties("Taxcode_TaxOnly").Value = False
					End If
				Case "Taxcode_TaxOnly"
					If CBool(sender.Value) Then
						Properties("Taxcode_IsInclusive").Value = True
					End If
                Case "Taxcode_TaxType_Dimension_ID"
                    SetReadOnlyQuota()
            End Select
		End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Only saved codes (ID not 0) that change percent, inclusiveness, TaxOnly, tax type or
            ' quota are checked. The query returns this code's row if any sales or purchase
            ' document, its items, or any financial document item references it. Any row cancels
            ' the save with a message key.
            If Me.ID <> 0 Then
                If Properties("Taxcode_Percent").HasChanged OrElse Properties("Taxcode_IsInclusive").HasChanged OrElse Properties("Taxcode_TaxOnly").HasChanged OrElse Properties("Taxcode_TaxType_Dimension_ID").HasChanged OrElse Properties("Taxcode_Quota").HasChanged Then
                    Dim subSQL As String = "SELECT Taxcode_ID FROM terpTaxcodes WHERE Taxcode_ID = " & ID & " AND (EXISTS (SELECT 1 FROM terpSalesDocuments WHERE SalesDocument_Taxcode_ID = Taxcode_ID)" & _
                    " OR EXISTS (SELECT 1 FROM terpSalesDocumentsItems WHERE SalesDocumentItem_Taxcode_ID = Taxcode_ID)" & _
                    " OR EXISTS (SELECT 1 FROM terpPurchaseDocuments WHERE PurchaseDocument_Taxcode_ID = Taxcode_ID)" & _
                    " OR EXISTS (SELECT 1 FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_Taxcode_ID = Taxcode_ID)" & _
                    " OR EXISTS (SELECT 1 FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_Taxcode_ID = Taxcode_ID))"
                    Dim table As Tools.Table = Portal.GetTable(subSQL)
                    If table.RowCount > 0 Then
                        Throw New BusinessObjects.BW2CancelledException("TaxcodeValuesCannotBeChangedDueToDependencies", Nothing)
                    End If
                End If
            End If

            Try
                ' A new code cannot enable the company relation filter. This exception and any
                ' failure from the security assertion are both rethrown as a cancellation carrying
                ' the original message.
                If ID = 0 AndAlso CBool(Properties("Taxcode_CompanyRelationFilterActive").Value) Then
                    Throw New System.Exception("Security cannot be activated unless tax code has been saved")
                End If
                Dim security As CompanySecurityValidation = GetCompanySecurityValidation()
                If Not (security Is Nothing) Then
                    security.Assert()
                End If
            Catch ex As System.Exception
                Throw New BusinessObjects.BW2CancelledException(ex.Message, Nothing)
            End Try

            If Not Cancel Then
                ' This check is skipped if Cancel was already set. For example, Percent 8.1 with
                ' AcquisitionTax 8.1 is rejected, while either one at 0 passes.
                If Properties("Taxcode_Percent").ValueAsDecimal <> 0 AndAlso Properties("Taxcode_AcquisitionTax_Percent").ValueAsDecimal <> 0 Then
                    Cancel = True
                    Throw New BusinessObjects.BW2CancelledException("AcquisitionTax_Message", Nothing)
                End If
            End If
        End Sub
    End Class
End Namespace

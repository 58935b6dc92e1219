Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Discounts
	''' <summary>
	''' Handles a discount item. It limits which products may be chosen, copies product or account
	''' fields from the parent into new items during layout, and looks up a prize dimension whenever
	''' the product variant changes. It also provides two shared actions that ask for one date and
	''' write it into the validity start or end of every selected discount.
	''' </summary>
	Public Class DiscountBase
		Inherits BusinessSuiteBase

		Protected Overrides Sub SetUserValidationRulesSQL()
			MyBase.SetUserValidationRulesSQL()
			' Limits Discount_Product_ID to products whose business object belongs to the group
			' named in the bracketed expression.
			Properties("Discount_Product_ID").UserValidationRuleSQL = "Product_BOID IN ([{GetBusinessObjectGroupMemberIDs(ba85c490-c977-46f5-922c-f86976c6b26d)}])"
		End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			Try
        ' Only a new item (ID 0) opened under a parent is prefilled. A parent with
        ' ProductVariant_ID takes precedence over one with Account_ID.
        If ID = 0 AndAlso Not Parent Is Nothing Then
          If Parent.Properties.Exists("ProductVariant_ID") Then
            ' A field is filled only when its property has a control found on the form.
            If Properties.Exists("RuntimePV_Discount_ProductVariant_ID") AndAlso Properties("RuntimePV_Discount_ProductVariant_ID").FindControl IsNot Nothing Then
              Properties("RuntimePV_Discount_ProductVariant_ID").Value = Parent.Properties("ProductVariant_ID").Value
            End If
            If Properties("Discount_Product_Group_Dimension_ID").FindControl IsNot Nothing Then
              Dim parent_parent As BusinessItem = Nothing
              ' The group dimension comes from the parent when the parent has Product_ID;
              ' otherwise it comes from the grandparent, if there is one.
              If Parent.Properties.Exists("Product_ID") Then
                parent_parent = Parent
              ElseIf Not Parent.Parent Is Nothing Then
                parent_parent = Parent.Parent
              End If
              If Not parent_parent Is Nothing AndAlso parent_parent.Properties.Exists("Product_Group_Dimension_ID") Then
                Properties("Discount_Product_Group_Dimension_ID").Value = parent_parent.Properties("Product_Group_Dimension_ID").Value
              End If
            End If
          ElseIf Parent.Properties.Exists("Account_ID") Then
            If Properties("Discount_Account_ID").FindControl IsNot Nothing Then
              Properties("Discount_Account_ID").Value = Parent.Properties("Account_ID").Value
            End If
            If Properties("Discount_Account_Sales_DiscountGroup_Dimension_ID").FindControl IsNot Nothing Then
              Properties("Discount_Account_Sales_DiscountGroup_Dimension_ID").Value = Parent.Properties("Account_Sales_DiscountGroup_Dimension_ID").Value
            End If
          End If
        End If
			Catch ex As Exception
				' Any failure while prefilling is logged, and layout carries on with the fields
				' left as they are.
				Portal.Trace.Log(ex, Me)
			End Try
		End Sub

		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case "Discount_ProductVariant_ID"
					Dim operationDimension As String = ""
					' Which price column is read depends on the group the business object belongs
					' to. If it is in neither group, the prize dimension is left untouched.
					If BusinessObject.IsInGroup("df44eeac-5904-413d-86ff-0393299f982a") Then
						operationDimension = "Sales"
					ElseIf BusinessObject.IsInGroup("d1385d53-9ffc-485a-99cb-b223348e4119") Then
						operationDimension = "Purchase"
					End If
					If operationDimension <> "" Then
						' Clearing the variant also clears the prize dimension.
						If sender.IsEmpty Then
							Properties("Discount_PrizeDimension").ManagedValue = Nothing
						Else
							' The column name is built from the operation, so "Sales" reads
							' ProductVariantPrize_SalesPrizeDimension from the row whose
							' ProductVariantPrize_ID equals the chosen variant value.
							Properties("Discount_PrizeDimension").ManagedValue = CType(GetSQLValue("SELECT ProductVariantPrize_" & operationDimension & "PrizeDimension FROM terpProductsVariantsPrizes WHERE ProductVariantPrize_ID=" & CLng(Properties("Discount_ProductVariant_ID").Value)), Integer)
						End If
					End If
			End Select
		End Sub

		''' <summary>
		''' Both actions share SetValidDate; they differ only in the date property they write.
		''' </summary>
		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetValidFrom(aci As ActionCallerInfo)
			SetValidDate(aci, "Discount_ValidFrom")
		End Sub

		<CallableAction(CallableActionMode.SharedAction)>
		Public Shared Sub SetValidTo(aci As ActionCallerInfo)
			SetValidDate(aci, "Discount_ValidUntil")
		End Sub

		''' <summary>
		''' Asks once for a date, defaulting to today, then opens, sets and saves each related item
		''' in turn. Nothing happens when there is no calling item, no portal or no selected IDs, or
		''' when InputDate returns the default Date.
		''' </summary>
		Private Shared Sub SetValidDate(aci As ActionCallerInfo, propertyName As String)
			Dim bi As BusinessItem = aci.GetCallingBusinessItem(False)
			If Not bi Is Nothing AndAlso Not bi.Portal Is Nothing AndAlso aci.RelatedItemIDRange.Any Then
				Dim d As Date = BW2Browser.Application.InputDate(bi, propertyName, Date.Today, Date.MinValue, Date.MaxValue, "Prime", "msgbox2", Nothing)
				If d <> Nothing Then
					For Each itemID In aci.RelatedItemIDRange
						Dim revenue As BusinessItem
						Try
							' The Finally block closes the item if it is still open. If saving
							' throws, the exception leaves the loop and the remaining items are
							' not changed.
							revenue = bi.Portal.OpenItem(itemID, BusinessItem.OpenStyle.Normal, Nothing)
							revenue.Properties(propertyName).ManagedValue = d
							revenue.SaveAndClose()
						Finally
							BusinessItem.CloseItemIfOpen(revenue)
						End Try
					Next
				End If
			End If
		End Sub

	End Class
End Namespace

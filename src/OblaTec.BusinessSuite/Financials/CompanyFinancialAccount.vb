' Maintains the assignment of financial accounts to a company per document business object, and
' aims to keep one default assignment for each company and business object pair. When the business
' object is chosen, the record becomes the default if none exists yet. Saving enforces the
' financial account's item security for the company and clears the default flag on the previous
' default. Deleting a default that still has sibling assignments is refused. A fixed tax code is
' required and editable only while the fixed-tax-code switch is on.
Namespace Financials
	Public Class CompanyFinancialAccount
		Inherits BusinessSuiteBase

		Public Sub New()
			MyBase.New()
		End Sub

        Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' Once a record exists, its document business object can no longer change, so it
			' cannot move to another default group.
			If ID <> 0 Then
				Properties("CompanyFinancialAccount_Document_BusinessObject_ID").ReadOnly = True
			End If
            SetRequired()
            SetReadOnly()
        End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			If sender.Name.Equals("CompanyFinancialAccount_Document_BusinessObject_ID") Then
				' A new business object invalidates the chosen account, so the account is cleared.
				Properties("CompanyFinancialAccount_FinancialAccount_ID").Value = Nothing
				If Not sender.IsEmpty Then
					' If the pair has no default yet, this record becomes the default and the flag
					' is locked, so the first assignment for a pair is always the default.
					If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpCompaniesFinancialAccounts WHERE CompanyFinancialAccount_IsDefault = 1 AND CompanyFinancialAccount_Document_BusinessObject_ID = " & Properties("CompanyFinancialAccount_Document_BusinessObject_ID").Value.ToString() & " AND CompanyFinancialAccount_Company_ID = " & Properties("CompanyFinancialAccount_Company_ID").Value.ToString)) = 0 Then
						Properties("CompanyFinancialAccount_IsDefault").Value = True
						Properties("CompanyFinancialAccount_IsDefault").ReadOnly = True
					Else
						Properties("CompanyFinancialAccount_IsDefault").Value = False
						Properties("CompanyFinancialAccount_IsDefault").ReadOnly = False
					End If
				End If
			End If
            If "CompanyFinancialAccount_UseFixedTaxcode".Equals(sender.Name, StringComparison.InvariantCultureIgnoreCase) Then
                If Not sender.ValueAsBoolean Then
                    Properties("CompanyFinancialAccount_FixedTaxcode_Taxcode_ID").Value = Nothing
                End If
                SetRequired()
                SetReadOnly()
            End If
        End Sub

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			' A default record cannot be unset here; another record for the same pair must be
			' saved as default, which clears this one.
			If CBool(Properties("CompanyFinancialAccount_IsDefault").Value) Then
				Properties("CompanyFinancialAccount_IsDefault").ReadOnly = True
			End If
		End Sub

		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			If Not Cancel Then
				Dim lFinancialAccountID As Long = CLng(Properties("CompanyFinancialAccount_FinancialAccount_ID").Value)
				' When item security is active on the account, a security setting linking it to
				' this company must exist, or the save is cancelled.
				If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpFinancialAccounts WHERE FinancialAccount_ItemSecurityActive = 1 AND FinancialAccount_ID = " & CLng(Properties("CompanyFinancialAccount_FinancialAccount_ID").Value) & " AND NOT EXISTS(SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = " & lFinancialAccountID & " AND ItemSecuritySetting_Related_Item_ID = " & CLng(Properties("CompanyFinancialAccount_Company_ID").Value) & ")")) > 0 Then
					Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException(String.Format(GetCaptionByKey("CompanyFinancialAccountSecurity"), GetCaptionByKey("*_FinancialAccount_ID"), Portal.Cache.GetItemTextMedium(lFinancialAccountID)), Nothing)
				End If
			End If
			' This runs even if the save is already cancelled, and it makes the record the default
			' when its pair has none.
			If Not CBool(Properties("CompanyFinancialAccount_IsDefault").Value) AndAlso CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpCompaniesFinancialAccounts WHERE CompanyFinancialAccount_IsDefault = 1 AND CompanyFinancialAccount_Document_BusinessObject_ID = " & Properties("CompanyFinancialAccount_Document_BusinessObject_ID").Value.ToString() & " AND CompanyFinancialAccount_Company_ID = " & Properties("CompanyFinancialAccount_Company_ID").Value.ToString)) = 0 Then
				Properties("CompanyFinancialAccount_IsDefault").Value = True
				Properties("CompanyFinancialAccount_IsDefault").ReadOnly = True
			End If
			MyBase.OnBeforeSave(Cancel)
		End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As OblaTec.BW2Browser.Database.DBScript, ByVal propertyResolver As System.Collections.Hashtable)
			MyBase.OnSaveInternal(dbs, propertyResolver)
			' The current default for the pair is looked up before this save's script runs, so it
			' is the previous default, or this record itself when this record already was the
			' default.
			If CBool(Properties("CompanyFinancialAccount_IsDefault").Value) Then
				Dim lCompanyFinancialAccountID As Long
				lCompanyFinancialAccountID = CLng(Portal.GetSQLValue("SELECT CompanyFinancialAccount_ID FROM terpCompaniesFinancialAccounts WHERE CompanyFinancialAccount_IsDefault = 1 AND CompanyFinancialAccount_Company_ID = " & CLng(Properties("CompanyFinancialAccount_Company_ID").Value) & " AND CompanyFinancialAccount_Document_BusinessObject_ID = " & CLng(Properties("CompanyFinancialAccount_Document_BusinessObject_ID").Value)))
				If lCompanyFinancialAccountID <> 0 Then
					Dim SQL As String = "UPDATE terpCompaniesFinancialAccounts SET CompanyFinancialAccount_IsDefault = 0 WHERE " & " CompanyFinancialAccount_ID = " & lCompanyFinancialAccountID
					' A new record has no ID yet, so the ID it will receive in dbs is excluded
					' instead.
					If Me.ID = 0 Then
						SQL &= " AND CompanyFinancialAccount_ID <> " & ResolvedID(dbs)
					Else
						SQL &= " AND CompanyFinancialAccount_ID <> " & CStr(Me.ID)
					End If
					dbs.AddSQL(SQL)
					' Clients are notified that the former default record has changed.
					Portal.PostServerEvent(dbs, OblaTec.BW2Global.ServerEventEnum.UpdateEvent, CStr(lCompanyFinancialAccountID), "", Long.MaxValue, Long.MaxValue, "", "")
				End If
			ElseIf CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpCompaniesFinancialAccounts WHERE CompanyFinancialAccount_IsDefault = 1 AND CompanyFinancialAccount_Document_BusinessObject_ID = " & Properties("CompanyFinancialAccount_Document_BusinessObject_ID").Value.ToString() & " AND CompanyFinancialAccount_Company_ID = " & Properties("CompanyFinancialAccount_Company_ID").Value.ToString)) = 0 Then
				Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("AtLeastOneFinancialAccountShouldBeDefault", Nothing)
			End If
		End Sub

		Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
			' The check applies only to interactive, checked, soft, non-forced deletes.
			If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso DeleteInfo.Portal.Application.Interactive AndAlso Not DeleteInfo.IsForceDelete(ItemID) Then
				' Returns the other records for the same company and business object, but only
				' when the record being deleted is the default, so a lone default can still be
				' deleted.
				Dim SQL As String = "SELECT * FROM terpCompaniesFinancialAccounts AS tbl1 WHERE " & " EXISTS (SELECT * FROM terpCompaniesFinancialAccounts AS tbl2 WHERE " & " tbl1.CompanyFinancialAccount_ID <> tbl2.CompanyFinancialAccount_ID AND " & " tbl1.CompanyFinancialAccount_Document_BusinessObject_ID = tbl2.CompanyFinancialAccount_Document_BusinessObject_ID AND " & " tbl1.CompanyFinancialAccount_Company_ID = tbl2.CompanyFinancialAccount_Company_ID And " & " tbl2.CompanyFinancialAccount_IsDefault = 1 AND tbl2.CompanyFinancialAccount_ID = " & ItemID & ")"
				Dim tbCompany As OblaTec.BW2Browser.Tools.Table = DeleteInfo.Portal.GetTableNoCacheUpdate(SQL)
				If tbCompany IsNot Nothing AndAlso tbCompany.RowCount > 0 Then
					Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("DefaultFinancialAccountCannotBeDeleted", Nothing)
				End If
			End If
		End Sub

        Private Sub SetRequired()
            Properties("CompanyFinancialAccount_FixedTaxcode_Taxcode_ID").RequiresValue = Properties("CompanyFinancialAccount_UseFixedTaxcode").ValueAsBoolean
        End Sub

        ''' <summary>
        ''' The tax code field is adjusted only when the whole item is editable; otherwise the base
        ''' class's read-only state is left as it is.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If Not [ReadOnly] Then
                Properties("CompanyFinancialAccount_FixedTaxcode_Taxcode_ID").ReadOnly = Not Properties("CompanyFinancialAccount_UseFixedTaxcode").ValueAsBoolean
            End If
        End Sub

    End Class

End Namespace

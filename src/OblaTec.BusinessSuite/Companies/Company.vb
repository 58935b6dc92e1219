' Business logic for a company item. It covers defaults and base-currency locking on create, user
' validation rules and pre-save checks for financial account and tax code properties, auto-number
' setup on the first save, and copying. Validation rules and save checks follow the same pattern:
' each property whose name ends in _FinancialAccount_ID or _Taxcode_ID may reference only an item
' that is either unrestricted or linked to this company in terpItemsSecuritySettings. Copying
' produces an unsaved company with a time-stamped code and no bank accounts.
Imports System.Collections
Imports System
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Common.Payments
Imports Nortavex.Business
Imports Nortavex.Business.Constants

Namespace Companies

    Public Class Company

        Inherits BusinessSuiteBase


        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' An unsaved company gets default dimensions and an editable base currency.
            If Me.ID = 0 Then


                Me.Properties("Company_Base_Currency_ID").ReadOnly = False
                Me.Properties("Company_AccountingType_Dimension_ID").Value = Me.Portal.GetItemIDbyGUID("4df0c15d-a354-4f4d-8aca-589a6406fa6a") 'AccountingType_VatCharge
                Me.Properties("Company_VATAccountingType_Dimension_ID").Value = Finance.Dimensions.VatReportingOnAgreedConsideration.Id
            Else
                ' Four counts are fetched in one call: projects, sales documents, purchase
                ' documents, and financial documents that are not in the deleted status.
                Dim tables() As Table = Me.GetTables("SELECT COUNT(*) FROM terpProjects WHERE Project_Company_ID=" & Me.ID, _
                                                     "SELECT COUNT(*) FROM terpSalesDocuments WHERE SalesDocument_Company_ID=" & Me.ID, _
                                                     "SELECT COUNT(*) FROM terpPurchaseDocuments WHERE PurchaseDocument_Company_ID=" & Me.ID, _
                                                     "SELECT COUNT(*) FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & Me.ID & String.Format(" AND FinancialDocument_Status_Dimension_ID <> {0}", Finance.Dimensions.FinancialDocumentStatusDeleted.Id))
                Dim HasChildren As Boolean = False
                For a As Integer = 0 To tables.GetUpperBound(0)
                    If CLng(tables(a).GetValue(0, 0)) > 0 Then
                        HasChildren = True
                        Exit For
                    End If
                Next
                ' The base currency becomes read-only as soon as any of the four counts is above
                ' zero; the loop stops at the first positive count.
                Me.Properties("Company_Base_Currency_ID").ReadOnly = HasChildren
            End If
        End Sub

        ''' <summary>
        ''' Each financial account property gets an extra condition, joined to any existing rule
        ''' with AND, that admits only accounts with item security off or linked to this company;
        ''' tax code properties get the same kind of condition, but only when they already hold a
        ''' non-zero value.
        ''' </summary>
        Protected Overrides Sub SetUserValidationRulesSQL()
            MyBase.SetUserValidationRulesSQL()
            For Each property_Renamed As BusinessProperty In Me.Properties.GetProperties()
                If property_Renamed.Name.EndsWith("_FinancialAccount_ID", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim newRule As String = property_Renamed.UserValidationRuleSQL
                    If newRule <> "" Then newRule &= " AND "
                    newRule &= "(FinancialAccount_ItemSecurityActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.ID & "))"
                    property_Renamed.UserValidationRuleSQL = newRule
                ElseIf property_Renamed.Name.EndsWith("_Taxcode_ID", StringComparison.InvariantCultureIgnoreCase) AndAlso CLng(property_Renamed.Value) <> 0 Then
                    Dim newRule As String = property_Renamed.UserValidationRuleSQL
                    If newRule <> "" Then newRule &= " AND "
                    newRule &= "(Taxcode_CompanyRelationFilterActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.ID & "))"
                    property_Renamed.UserValidationRuleSQL = newRule
                End If
            Next
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            If ID = 0 Then
                Dim max As Integer
                ' A result of zero or below means no limit applies; otherwise a new company is
                ' refused once the cached item count for this business object reaches the returned
                ' maximum.
                max = BW2Browser.ClientLicenseChecker.Instance.GetMaxModuleCalsByModule(33)
                If max > 0 AndAlso Me.Portal.Cache.GetCachedIDs(Me.BusinessObject.ID).Length >= max Then
                    Throw New BW2CancelledException("ReachedMaximumNumberOfCompanies")
                End If
            End If

            'Check for tax code or financial account which are not available for a particular company
            If Not Cancel Then
                Dim securityQueries As New List(Of String)
                For Each property_Renamed As BusinessProperty In Me.Properties.GetProperties()
                    If property_Renamed.Name.EndsWith("_FinancialAccount_ID", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim financialAccountID As Long = CLng(property_Renamed.Value)
                        If financialAccountID <> 0 Then
                            ' Each query returns a row only when the referenced item is restricted
                            ' and has no security setting linking it to this company; the property
                            ' name is selected as a literal so the error can name the offending
                            ' field.
                            securityQueries.Add("SELECT FinancialAccount_ID, " & CDBStr(property_Renamed.Name) & " AS PropertyName FROM terpFinancialAccounts " &
                                                "WHERE FinancialAccount_ID = " & financialAccountID & " AND FinancialAccount_ItemSecurityActive = 1 AND " &
                                                "NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.ID & ")")
                        End If
                    ElseIf property_Renamed.Name.EndsWith("_Taxcode_ID", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim taxcodeID As Long = CLng(property_Renamed.Value)
                        If taxcodeID <> 0 Then
                            securityQueries.Add("SELECT Taxcode_ID, " & CDBStr(property_Renamed.Name) & " AS PropertyName FROM terpTaxcodes " &
                                                "WHERE Taxcode_ID = " & taxcodeID & " AND Taxcode_CompanyRelationFilterActive = 1 AND " &
                                                "NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_Related_Item_ID = " & Me.ID & ")")
                        End If
                    End If
                Next

                If securityQueries.Count > 0 Then
                    ' All checks run as one batch, and the first table that has a row cancels the
                    ' save by throwing.
                    Dim securityTables As Table() = Me.Portal.GetTables(securityQueries.ToArray)
                    For i As Integer = 0 To securityTables.Length - 1
                        If securityTables(i).RowCount > 0 Then
                            Dim propertyName As String = CStr(securityTables(i).GetValue(0, 1))
                            ' The message template comes from the property's suffix; its {0}
                            ' becomes the translated caption of the property, or the raw name if
                            ' no translation exists, and its {1} becomes the medium text of the
                            ' offending item.
                            Dim resourceKey As String = If(propertyName.EndsWith("_FinancialAccount_ID", StringComparison.InvariantCultureIgnoreCase), Me.GetCaptionByKey("CompanyFinancialAccountSecurity"), Me.GetCaptionByKey("CompanyTaxcodeSecurity"))
                            If Me.Portal.Translation.ContainsTranslation(propertyName) Then propertyName = Me.GetCaptionByKey(propertyName)
                            Throw New BW2CancelledException(String.Format(resourceKey, propertyName, Me.Portal.Cache.GetItemTextMedium(CLng(securityTables(i).GetValue(0, 0)))))
                        End If
                    Next
                End If
            End If
        End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            If ID = 0 Then

                ' On the first save the company's auto numbers are synchronized inside the same
                ' script, keyed by the company GUID.
                BW2Browser.AutoNumber.SynchronizeCompanyAutoNumbers(Portal, dbs, GUID)
            End If
        End Sub

        <CallableAction()> _
        Public Sub CopyAndEdit()
            ' CopyItemInternal gives the copy a time-stamped code, but it is blanked here so the
            ' user has to enter one before saving.
            Dim bi As BusinessItem = CopyItemInternal()
            If bi IsNot Nothing Then
                bi.Properties("Company_Code").Value = ""
                bi.Show()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing if the item cannot be created; if a later step fails, the error is
        ''' reported and the partly prepared copy is still returned.
        ''' </summary>
        Protected Function CopyItemInternal() As BusinessItem
            Dim newCompany As BusinessItem = Nothing
            Try
                newCompany = Me.CreateItem(BusinessObject.GUID, True)
                newCompany.CopyFrom(Me)


                Dim companyCode As String = CStr(newCompany.Properties("Company_Code").Value)
                ' The format pattern is 15 characters long, so the base is cut to 35 characters;
                ' "_" plus the 14-digit timestamp then keeps the code within 50, e.g. a
                ' 40-character code becomes 35 + 15 = 50 characters.
                Dim maxBase As Integer = 50 - ("_yyyyMMddhhmmss").Length
                If companyCode.Length > maxBase Then
                    companyCode = companyCode.Substring(0, maxBase)
                End If
                companyCode &= "_" & Date.Now.ToString("yyyyMMddHHmmss")
                newCompany.Properties("Company_Code").ManagedValue = companyCode
                ' The copy starts with no sales or purchase bank account.
                newCompany.Properties("Company_Sales_BankAccount_ID").ManagedValue = Nothing
                newCompany.Properties("Company_Purchase_BankAccount_ID").ManagedValue = Nothing

            Catch exc As BW2DataException
                Me.OnDataException(exc, False)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Return newCompany
        End Function

    End Class
End Namespace

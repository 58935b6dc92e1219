Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace ImportExport.FromExcel
    Public Class ImportFinancialAccount
        Inherits ImportBase

        ''' <summary>
        ''' Column index of the optional Company_Security column. It stays 0 when the sheet has no
        ''' such column, and then all item-security handling below is skipped.
        ''' </summary>
        Protected m_CompanySecurity As Integer = 0
        ''' <summary>
        ''' Company of the current row. OnImportItem sets it and OnAfterSaveItem reads it for the
        ''' same row; -1 means no company.
        ''' </summary>
        Protected m_company_ID As Long = -1


        Public Sub New(BItem As BusinessItem, BOGUID As String, Optional AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportFinancialAccount"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            CheckColumnAvailable("FinancialAccount_Type_Dimension_ID", Message)
            CheckColumnAvailable("FinancialAccount_Currency_ID", Message)
            CheckColumnAvailable("FinancialAccount_Special_Dimension_ID", Message)
            CheckColumnAvailable("FinancialAccount_Default_Taxcode_ID", Message)
        End Sub

        ''' <summary>
        ''' Finds the Company_Security column before the base import is called, so each row
        ''' processed there can use the index.
        ''' </summary>
        Protected Overrides Sub OnImport(DBS As DBScript)
            Dim MyRangeCompanySecurity As Workbook.Sheet.Range = Sheet.Find("Company_Security")
            If MyRangeCompanySecurity IsNot Nothing Then
                m_CompanySecurity = MyRangeCompanySecurity.Cell.ColumnIndex
            End If
            MyBase.OnImport(DBS)
        End Sub

        Protected Overrides Sub OnImportItem(DBS As DBScript, BItem As BusinessItem)
            MyBase.OnImportItem(DBS, BItem)
            If m_CompanySecurity > 0 Then
                ' The company is looked up by Company_Name. Single quotes are doubled, so a name
                ' like A'B is sent as A''B inside the SQL string literal. Only a result other than
                ' -1 turns on FinancialAccount_ItemSecurityActive.
                Dim CompanyName As String = GetValue(m_ExcelDataRowIndex, m_CompanySecurity)
                m_company_ID = CLng(Portal.CurrentInstance.GetSQLValue("Select Company_ID from terpCompanies where Company_Name = '" & Replace(CompanyName, "'", "''") & "'"))
                If m_company_ID <> -1 Then
                    BItem.Properties("FinancialAccount_ItemSecurityActive").ManagedValue = True
                End If
            End If
            If BItem.Id = 0 Then
                'Ensure that activation trigger doesn't hinder 
                'import of data created in other environments
                BItem.Properties("FinancialAccount_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        ''' <summary>
        ''' Runs after each saved account when a company was found for the row. It creates an item
        ''' of the business object with the fixed GUID, links it to the account through ResolveID on
        ''' its UniqueId, grants the company write and delete rights, and adds it to the same
        ''' DBScript as the account.
        ''' </summary>
        Protected Overrides Sub OnAfterSaveItem(DBS As DBScript, BItem As BusinessItem)
            If m_CompanySecurity > 0 And m_company_ID <> -1 Then
                Dim IS_BItem As BusinessItem = Portal.CurrentInstance.CreateItem("cb143c50-ef3d-4b04-aafa-86d00e311519", False)
                IS_BItem.Properties("ItemSecuritySetting_Item_ID").Value = New BusinessObjects.ResolveID(BItem.UniqueId)
                IS_BItem.Properties("ItemSecuritySetting_Item_BOID").Value = Portal.CurrentInstance.GetItemIDbyGUID("87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b")
                IS_BItem.Properties("ItemSecuritySetting_Related_Item_ID").Value = m_company_ID
                IS_BItem.Properties("ItemSecuritySetting_CanWrite").Value = True
                IS_BItem.Properties("ItemSecuritySetting_CanDelete").Value = True
                IS_BItem.SaveAndCloseToDBScript(DBS, False)


            End If
        End Sub

    End Class
End Namespace

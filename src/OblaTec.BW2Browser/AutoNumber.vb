' Creates the per-company copies of auto-number definitions. The method reads three tables in one
' batch: the target companies, the template number definitions and the per-company numbers that
' already exist. It then adds a number item for every company and filter pair that has none yet. A
' filter listed with an empty value is skipped, the two mapped filters are stored under their
' "_Div" names, and unlisted filters keep their own name. Writes go to the caller's DBScript,
' which the caller must execute, or to a transactional script created, executed and disposed here.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.ObjectModel

Public Class AutoNumber
    Inherits BusinessItem

    Public Sub New()
        MyBase.New()
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub ReplicateAutoNumbersToCompanies()
        SynchronizeCompanyAutoNumbers(Me.Portal, Nothing, Nothing)
    End Sub

    Public Shared Sub SynchronizeCompanyAutoNumbers(portal As Portal, externalDbs As Database.DBScript, companyGuid As String)
        Const SQLCOMPANIES As Integer = 0
        Const SQLNUMBERDEFS As Integer = 1
        Const SQLNUMBERS As Integer = 2
        ' Maps a template filter to the filter stored for the company. For example "Case_Number"
        ' maps to "" and is skipped, "PurchaseDocument_Number" becomes
        ' "PurchaseDocument_Number_Div", and a filter not listed here is copied under its own
        ' name.
        Dim mapSafeFiltersToActionKeys As New Dictionary(Of String, String)
        mapSafeFiltersToActionKeys.Add("Account_Number", "")
        mapSafeFiltersToActionKeys.Add("Case_Number", "")
        mapSafeFiltersToActionKeys.Add("Document_Code", "")
        mapSafeFiltersToActionKeys.Add("FinancialDocumentItem_Number", "")
        mapSafeFiltersToActionKeys.Add("KBArticle_Number", "")
        mapSafeFiltersToActionKeys.Add("Objective_Code", "")
        mapSafeFiltersToActionKeys.Add("PaymentOrder_Number", "")
        mapSafeFiltersToActionKeys.Add("ProductionDocumentItem_Number", "")
        mapSafeFiltersToActionKeys.Add("Project_Code", "")
        mapSafeFiltersToActionKeys.Add("Risk_Code", "")
        mapSafeFiltersToActionKeys.Add("SalesDocument_Number", "")
        mapSafeFiltersToActionKeys.Add("TextBlock_Number", "")
        mapSafeFiltersToActionKeys.Add("PurchaseDocument_Number", "PurchaseDocument_Number_Div")
        mapSafeFiltersToActionKeys.Add("FinancialDocument_Number", "FinancialDocument_Number_Div")
        ' Three slots indexed by the constants above; GetTables returns one table per query in the
        ' same order, so ts(SQLNUMBERS) matches schemas(SQLNUMBERS).
        Dim schemas(2) As String
        schemas(SQLCOMPANIES) = "SELECT Company_ID FROM terpCompanies WHERE Company_BOID IN ([{GetBusinessObjectGroupMemberIDs(50d4de5e-f139-4d78-a861-38b10a6a5691)}])"
        If Not String.IsNullOrEmpty(companyGuid) Then
            ' Narrows the companies to the single item with this GUID, with single quotes doubled
            ' so the GUID stays inside the SQL string literal.
            schemas(SQLCOMPANIES) += " AND Company_ID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & companyGuid.Replace("'", "''") & "')"
        End If
        ' ReplaceSQL expands the [{...}] group placeholder before the query runs; the other two
        ' queries contain no placeholder.
        schemas(SQLCOMPANIES) = Portal.CurrentInstance.Application.StartItem.ReplaceSQL(schemas(SQLCOMPANIES))
        schemas(SQLNUMBERDEFS) = "SELECT Number_Filter, Number_Next, Number_Max_SQL FROM tbw2Numbers WHERE Number_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='c8412c54-829e-4a79-8896-dbf6b0c57851')"
        schemas(SQLNUMBERS) = "SELECT Number_Filter, Number_Item_ID FROM tbw2Numbers WHERE Number_BOID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='1692488b-ea7a-4933-a46f-135f0aae55f2')"
        Dim ts As Tools.Table() = portal.GetTables(schemas)
        Dim dbs As DBScript = externalDbs
        Try
            ' Without a caller script, a local one is opened in a transaction that commits when it
            ' executes.
            If dbs Is Nothing Then
                dbs = portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
            End If
            ' When a company GUID is given but the query finds no row, a fake row with Company_ID
            ' 0 makes the outer loop run once. That 0 skips the existence check and makes the new
            ' number point to the company by GUID.
            If ts(SQLCOMPANIES).RowCount = 0 AndAlso Not String.IsNullOrEmpty(companyGuid) Then
                ts(SQLCOMPANIES).Rows.Add(1)
                ts(SQLCOMPANIES).SetValue(0, 0, 0)
            End If
            For i As Integer = 0 To ts(SQLCOMPANIES).RowCount - 1
                Dim companyID As Long = CLng(ts(SQLCOMPANIES).GetValue(i, "Company_ID"))
                For n As Integer = 0 To ts(SQLNUMBERDEFS).RowCount - 1
                    Dim filter As String = CStr(ts(SQLNUMBERDEFS).GetValue(n, "Number_Filter"))
                    Dim defaultType As String = filter
                    If mapSafeFiltersToActionKeys.ContainsKey(filter) Then
                        defaultType = mapSafeFiltersToActionKeys(filter)
                    End If
                    If Not String.IsNullOrEmpty(defaultType) Then
                        'we are only interested in filters that have a predefined default type, standard types are unsafe
                        Dim numberFound As Boolean = False
                        If companyID <> 0 Then
                            'the number def for this type might already be defined for this company
                            For c As Integer = 0 To ts(SQLNUMBERS).RowCount - 1
                                ' A number counts as existing only when both the translated filter
                                ' and the company ID match, so each company gets at most one entry
                                ' per filter from this pass.
                                If CStr(ts(SQLNUMBERS).GetValue(c, "Number_Filter")) = defaultType AndAlso CLng(ts(SQLNUMBERS).GetValue(c, "Number_Item_ID")) = companyID Then
                                    numberFound = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not numberFound Then
                            'we have to create a entry for the number in this company
                            Dim startNumber As Long = CLng(ts(SQLNUMBERDEFS).GetValue(n, "Number_Next"))
                            Dim n_autoNumber As BusinessItem = Portal.CurrentInstance.CreateItem("1692488b-ea7a-4933-a46f-135f0aae55f2", True)
                            n_autoNumber.Properties("Number_BusinessSolution_Guid").Value = ""

                            If companyID <> 0 Then
                                n_autoNumber.Properties("Number_Item_ID").Value = companyID
                            Else
                                ' With ID 0 there is no company ID to store, so the item is
                                ' referenced through a ResolveID built from its GUID.
                                n_autoNumber.Properties("Number_Item_ID").Value = New BusinessObjects.ResolveID(New ItemUniqueId(0, 0, companyGuid))
                            End If

                            n_autoNumber.Properties("Number_Filter").Value = defaultType
                            Dim sqlMax As String = CStr(ts(SQLNUMBERDEFS).GetValue(n, "Number_Max_SQL"))
                            ' An empty template query falls back to a named template. For example,
                            ' defaultType "FinancialDocument_Number_Div" gives
                            ' "[{SQLTemplate.AutoNumbers.FinancialDocument_Number_Div}]".
                            If String.IsNullOrEmpty(sqlMax) Then
                                n_autoNumber.Properties("Number_Max_SQL").Value = "[{SQLTemplate.AutoNumbers." & defaultType & "}]"
                            Else
                                n_autoNumber.Properties("Number_Max_SQL").Value = sqlMax
                            End If
                            n_autoNumber.Properties("Number_Next").Value = startNumber
                            ' Only queues the save in the script; nothing reaches the database
                            ' until Execute.
                            n_autoNumber.SaveAndCloseToDBScript(dbs, False)
                        End If

                    End If
                Next
            Next
            ' A caller-supplied script is left for the caller to execute, so several changes can
            ' commit together.
            If externalDbs Is Nothing Then
                dbs.Execute()
            End If
        Finally
            ' Runs on success and on exceptions, and disposes only a script created here, never
            ' the caller's.
            If externalDbs Is Nothing AndAlso dbs IsNot Nothing Then
                dbs.Dispose()
                dbs = Nothing
            End If
        End Try
    End Sub
End Class

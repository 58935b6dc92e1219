' Turns services selected in a tree grid into sales document lines on the parent document and
' marks those services as invoiced, all within one database script. Choosing "SaveService" runs
' SaveService, which starts a transaction and calls SaveSelectedService. That calls
' GetListOfInvoiceLines, which checks the services, runs an aggregation query chosen by the
' accounting-detail property and builds one item per result row through CreateDocumentLine. The
' items are saved into the script, then MarkServicesAsInvoiced adds per-service updates, and only
' then is the script executed. Runtime_DropTarget_NodeOrder is shared state: it advances with each
' batch and is restored if execution fails.
Imports Nortavex.Business
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Documents.SalesDocuments
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business.Taxes

Namespace Sales.Documents

    ''' <summary>
    ''' Form logic kept in runtime properties; Runtime_AccountingDetail_ID acts as the grouping mode
    ''' and is remembered per user between sessions.
    ''' </summary>
    Public Class AddServices
        Inherits BusinessSuiteBase

#Region "create and init"
        Protected Overrides Sub OnCreate()

            ' The product and variant properties are registered before the base initialization
            ' runs, while the other runtime properties are added after it.
            Properties.Add("Runtime_Product_ID",
                           BusinessProperty.BusinessPropertyDataTypeEnum.tID,
                           True,
                           PropertyInfo.ContentType.ctNormal, 0
                          ).BrowseGUID = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe"

            Properties.Add("Runtime_ProductVariant_ID",
                           BusinessProperty.BusinessPropertyDataTypeEnum.tID,
                           True,
                           PropertyInfo.ContentType.ctNormal, 0
                          ).BrowseGUID = "0490015d-86a2-4c5a-9d60-f784e0a560e8"

            MyBase.OnCreate()

            ' These keys must match the names used in AddMenuItemsToToolBar and OnMenuItemClick.
            Menus.Add("SaveService", "SaveService", "additem", "")
            Menus.Add("Close", "Close", "", "")

            Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_Rate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
            ' A rate of 1.0 is the default until something sets another value.
            Properties("Runtime_Rate").Value = 1.0
            Dim k = Properties.Add("Runtime_AccountingDetail_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            k.BrowseGUID = "6cc1e780-9930-4780-87e0-3895cacacee5"
            k.RequiresValue = True
            ' A stored value of 0 is treated as "nothing saved yet", and the registry default is
            ' used instead; OnHide writes the value back.
            Dim v As Long = UserSettings.GetLong("Runtime_AccountingDetail_ID")
            If v = 0 Then
                Properties("Runtime_AccountingDetail_ID").Value = Portal.RegistryEntry("a103c1bb-9331-4daf-a785-4b7a6133956a")
            Else
                Properties("Runtime_AccountingDetail_ID").Value = v
            End If


            ' Drop target settings: the ID becomes the parent item of each new line, and NodeOrder
            ' plus multiples of NodeOrderStep place the new lines after that position.
            Properties.Add("Runtime_DropTarget_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_DropTarget_NodeOrder", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0).Value = 0
            ' With NodeOrder 5 and step 0.001, three new lines get orders 5.001, 5.002 and 5.003,
            ' and NodeOrder then becomes 5.003, so the next batch follows them.
            Properties.Add("Runtime_DropTarget_NodeOrderStep", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0).Value = 0.001
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                ' Changing the grouping mode can enable or disable the product selection, so the
                ' controls are refreshed right away.
                Case "Runtime_AccountingDetail_ID"
                    UpdateProductControls()
            End Select
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' Refreshing again after layout means the enabled state is also correct when the
            ' controls first exist.
            UpdateProductControls()
        End Sub

        ''' <summary>
        ''' Product selection only matters for maximum aggregation, where CreateDocumentLine puts
        ''' the chosen product and variant on the single resulting line.
        ''' </summary>
        Protected Overridable Sub UpdateProductControls()
            Dim ProductControlsEnabled = CLng(Properties("Runtime_AccountingDetail_ID").Value) = Constants.Sales.Dimensions.ServiceAggregationMaximum.ID
            Dim tProductControl As BW2Browser.Forms.Control = Properties("Runtime_Product_ID").FindControl
            If tProductControl IsNot Nothing AndAlso tProductControl.Page IsNot Nothing Then
                ' Every control on the page that holds the product control is toggled, not only
                ' the product field, so any other control placed on that page follows the same
                ' rule.
                For tIndex = 0 To tProductControl.Page.Controls.Count - 1
                    tProductControl.Page.Controls.Item(tIndex).Enabled = ProductControlsEnabled
                Next
            End If

            If Not ProductControlsEnabled Then
                ' Clearing the product when it is disabled stops a stale choice from being used if
                ' the mode changes back later.
                Properties("Runtime_Product_ID").Value = Nothing
            Else
                If Properties("Runtime_Product_ID").Value Is Nothing Then
                    ' A default product is filled in only when none is set. If the ID lookup
                    ' fails, the exception is ignored and the product stays empty.
                    Dim tProductGUID = Portal.RegistryEntry("84d2eb3f-58bc-4a4c-837d-d854d1439758")
                    If Not String.IsNullOrEmpty(tProductGUID) Then
                        Try
                            Dim tProductID = Portal.GetItemIDbyGUID(tProductGUID)
                            Properties("Runtime_Product_ID").Value = tProductID
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If

        End Sub
#End Region

#Region "AddServices_ui"

        ''' <summary>
        ''' Overridable so derived forms can build a different toolbar with the same menu keys.
        ''' </summary>
        Protected Overridable Sub AddMenuItemsToToolBar()
            Host.ToolBar.Add(Menus("SaveService"), True, 0)
            Host.ToolBar.AddSeparator()
            Host.ToolBar.Add(Menus("Close"), True, 0)
            Host.ToolBar.AddSeparator()
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            AddMenuItemsToToolBar()
        End Sub

        Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)

            Select Case Key
                Case "SaveService"
                    ' If SaveService throws, the close below is not reached, so the form stays
                    ' open after a failed transfer.
                    SaveService()
                    If ShouldBeClosedAfterTransfer() Then
                        Close()
                    End If

                Case "Close"
                    Close()
            End Select
        End Sub

        Protected Overrides Sub OnHide()
            MyBase.OnHide()
            ' Stores the current grouping mode so that OnCreate restores it the next time the form
            ' opens.
            UserSettings.SetValue("Runtime_AccountingDetail_ID", CLng(Properties("Runtime_AccountingDetail_ID").Value))
        End Sub
#End Region

        ''' <summary>
        ''' Returns True for an empty selection. Otherwise it counts the selected services of the
        ''' object type given by the GUID whose project requires a visa but which have no visa
        ''' personnel. It returns True only when that count is zero. The IDs are joined directly
        ''' into the SQL text.
        ''' </summary>
        Protected Function CheckSelectedServices(mIDs() As Long) As Boolean
            If mIDs.Count = 0 Then Return True

            Dim fSQL = "SELECT count(*) AS cnt " &
                    "FROM terpServices INNER JOIN terpProjects ON Service_Project_ID = Project_ID " &
                    "WHERE Project_ServicesRequireVisa <> 0 AND Service_Visa_Personnel_ID IS NULL" &
                    " AND Service_ID IN (" & String.Join(",", mIDs) & ")" &
                    " AND Service_BOID = " & Portal.GetItemIDbyGUID("faf108a1-c9cc-4d42-9357-e8021cd5dad1")
            Return CInt(Portal.GetSQLValue(fSQL)) = 0
        End Function

        Private Sub SaveService()
            Dim BOIDs() As Long
            Dim mIDs() As Long
            ' MarkServicesAsInvoiced reads BOIDs(i) for each mIDs(i), so BOIDs must come back from
            ' the grid aligned with the selected IDs.
            mIDs = CType(Host.Control("TreeGrid1"), TreeGrid).GetSelectedIDs(BOIDs)

            Dim tDBScript As DBScript = Portal.CreateDBScript
            ' Items and service updates go into one transaction, so either the lines are created
            ' and the services marked together, or neither happens.
            tDBScript.AddBeginTransaction()
            tDBScript.AddCommitAllTransactionsOnExecute()

            ' GetListOfInvoiceLines advances the node order before the script runs, so the earlier
            ' value is kept to undo that if execution fails.
            Dim tNodeOrderBefore = Properties("Runtime_DropTarget_NodeOrder").Value

            ' The accounting-detail property doubles as the grouping type that picks the
            ' aggregation query.
            SaveSelectedService(BOIDs,
                                mIDs,
                                CLng(Properties("Runtime_AccountingDetail_ID").Value),
                                tDBScript
                               )

            ' Failures while executing the script are logged here, the node order is restored and
            ' the error is passed on.
            Try
                tDBScript.Execute()
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
                Properties("Runtime_DropTarget_NodeOrder").Value = tNodeOrderBefore
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' For each service the item is locked, linked to the parent document with the status set
        ''' from the GUID lookup, announced with an update server event and unlocked, all inside the
        ''' caller's script. The BOIDs and mIDs arrays are indexed in parallel.
        ''' </summary>
        Public Sub MarkServicesAsInvoiced(BOIDs() As Long, mIDs() As Long, dbs As DBScript)
            For i = 0 To mIDs.Length - 1
                Dim mID = mIDs(i) : Dim BOID = BOIDs(i)
                dbs.AddLockItem(mID, BOID)

                Dim tParentID = Parent.ID.ToString
                If Parent.ID = 0 Then
                    ' A parent ID of 0 means the document is not yet saved, so an ID resolver
                    ' string is used in its place within the script.
                    tParentID = New ResolveID(Parent.UniqueId).ResolverString(dbs)
                End If

                dbs.AddSQL("UPDATE terpServices SET Service_SalesDocument_ID=" & tParentID & _
                           ", Service_Status_Dimension_ID = " & Portal.GetItemIDbyGUID("25fc9867-4d66-4ac8-8ded-bdafbd164747") & _
                           " WHERE Service_ID=" & mID)
                Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, mID, BOID)
                dbs.AddUnlockItem(mID, BOID)
            Next
        End Sub

        ''' <summary>
        ''' Finishes one document item. Row index i sets its node order; the product override
        ''' applies only under maximum aggregation; and the price is converted from the project
        ''' currency (currId) to the document currency, adjusted for inclusive tax and rounded.
        ''' </summary>
        Public Sub CreateDocumentLine(bi As BusinessItem, currId As Long, i As Integer, DocuCurrID As Long, DocuCurrRate As Decimal, documentCompanyId As Long, documentDate As Date, documentInputCurrRate As Decimal, GroupingType As Long, projectId As Long)
            Dim tBOGUID As String = bi.GUID

            '' validate before assignment. When transferring multiple documents, these values can be set already
            If Parent.ID = 0 Then bi.Properties("SalesDocumentItem_SalesDocument_ID").Value = New ResolveID(Parent.UniqueId)

            ' For NodeOrder 5, step 0.001 and row i = 0, the line gets 5.001.
            ' GetListOfInvoiceLines moves the stored NodeOrder forward only after all rows are
            ' built.
            bi.Properties("SalesDocumentItem_NodeOrder").Value = CDec(Properties("Runtime_DropTarget_NodeOrder").Value) + ((i + 1) * CDec(Properties("Runtime_DropTarget_NodeOrderStep").Value))
            bi.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value = Properties("Runtime_DropTarget_ID").Value

            If (GroupingType = Nortavex.Business.Constants.Sales.Dimensions.ServiceAggregationMaximum.ID) Then
                ' An empty product or variant property converts to 0 here.
                bi.Properties("SalesDocumentItem_Product_ID").Value = CLng(Properties("Runtime_Product_ID").Value)
                bi.Properties("SalesDocumentItem_ProductVariant_ID").Value = CLng(Properties("Runtime_ProductVariant_ID").Value)
            End If

            bi.Properties("SalesDocumentItem_UnitFactor").Value = 1.0


            bi.Properties("SalesDocumentItem_Project_ID").Value = projectId
            bi.Properties("SalesDocumentItem_ExplicitPrizing").Value = True
            Dim tDocItemPrize = CDec(bi.Properties("SalesDocumentItem_Prize").Value)

            ' project currency <> document currency => change prize
            Dim tCurrencyCalculator = CurrencyCalculatorFactory.Instance
            ' The rate stays 0 unless the project currency is the base currency (use the document
            ' rate) or the document company's currency (use the input rate).
            Dim tCurrencyRate = New Decimal()
            If currId = CurrencyCalculatorFactory.Instance.BaseCurrency.ID Then
                tCurrencyRate = DocuCurrRate
            ElseIf currId = tCurrencyCalculator.GetCompanyCurrency(documentCompanyId).ID Then
                tCurrencyRate = documentInputCurrRate
            End If
            If tCurrencyRate <> 0 Then
                ' The reciprocal of the rate is passed, so a rate of 1.25 passes 0.8.
                tDocItemPrize = tCurrencyCalculator.ChangeUsingRate(tDocItemPrize, currId, DocuCurrID, 1 / tCurrencyRate)
            Else ' without a rate everything goes through the currency converter
                ' A zero rate, whether no case matched or the matched rate was itself 0, falls
                ' back to conversion by company and document date.
                tDocItemPrize = tCurrencyCalculator.Change(tDocItemPrize, currId, DocuCurrID, documentCompanyId, documentDate)
            End If

            Dim tTaxCalculator As ITaxCalculator = Nortavex.ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)
            Dim tTaxCodeID As Long = bi.Properties("SalesDocumentItem_TaxCode_ID").ValueAsInt64
            ' For inclusive tax codes the price is raised by the amount GetTaxNet returns for the
            ' converted price.
            If tTaxCalculator.IsInclusive(tTaxCodeID) Then
                tDocItemPrize += tTaxCalculator.GetTaxNet(tTaxCodeID, tDocItemPrize)
            End If

            bi.Properties("SalesDocumentItem_Prize").Value = Math.Round(tDocItemPrize, 2)

        End Sub

        ''' <summary>
        ''' When there is nothing to transfer the list is Nothing, so no items are saved and no
        ''' services are marked. Otherwise all items are added to the script before the service
        ''' updates.
        ''' </summary>
        Public Sub SaveSelectedService(BOIDs() As Long,
                                       mIDs() As Long,
                                       GroupintType As Long,
                                       dbs As OblaTec.BW2Browser.Database.DBScript
                                      )

            Dim tList = GetListOfInvoiceLines(BOIDs, mIDs, GroupintType)

            If tList IsNot Nothing Then
                For Each tBusinessitem In tList
                    tBusinessitem.SaveAndCloseToDBScript(dbs, False)
                Next
                MarkServicesAsInvoiced(BOIDs, mIDs, dbs)
            End If
        End Sub

        Public Function GetListOfInvoiceLines(BOIDs() As Long,
                                              mIDs() As Long,
                                              GroupingType As Long,
                                              Optional GroupintProductID As Long = 0
                                             ) As List(Of BusinessItem)

            ' Callers receive Nothing here, not an empty list, and must check for it.
            If mIDs.Count = 0 Then
                Return Nothing
            End If

            ' Any selected service that needs a visa and has none stops the whole transfer with a
            ' localizable error.
            Dim itemValidationPassed = CheckSelectedServices(mIDs)
            If Not itemValidationPassed Then
                Throw New Nortavex.LocalizableException("NotSignedServicesInvoicingError",
                    "Not signed services can not be invoiced!")
            End If

            Dim tList = New List(Of BusinessItem)

            Dim tProjectID = CLng(FindParentPropertyValue("SalesDocument_ID"))
            Dim tDocumentCurrencyID As Long = CLng(FindParentPropertyValue("SalesDocument_Currency_ID"))
            Dim tDocumentCurrRate As Decimal = CDec(FindParentPropertyValue("SalesDocument_CurrencyRate"))
            Dim tDocumentInputCurrRate As Decimal = CDec(FindParentPropertyValue("SalesDocument_Input_CurrencyRate"))
            Dim tDocumentCompanyId As Long = FindParentPropertyValue("SalesDocument_Company_ID")
            Dim tDocumentDate As Date = CDate(FindParentPropertyValue("SalesDocument_Date"))
            Dim OnlyIDs As String = BW2Browser.TextConverter.Join(mIDs, ",")

            ' Finds selected services that are neither Service nor Expense objects, or that
            ' already have a status or a sales document. A single such row aborts the whole
            ' transfer, and the message gives the count and the first offending row.
            Dim tDataCheck As Table = Portal.GetTable(String.Format(
                    "SELECT Service_ID, Service_BOID, Service_Status_Dimension_ID, Service_SalesDocument_ID, Service_DateStart
FROM terpServices
WHERE Service_ID IN ({0})
AND (
Service_BOID NOT IN ({1}, {2})
OR 
Service_Status_Dimension_ID IS NOT NULL
OR
Service_SalesDocument_ID IS NOT NULL
)",
                    OnlyIDs,
                    Constants.CustomerServices.Objects.Service.ID,
                    Constants.CustomerServices.Objects.Expense.ID
            ))
            If tDataCheck.RowCount > 0 Then
                Throw New ArgumentException(
                    String.Format(
                        "{0} services are in a wrong state for invoicing. First service:" + vbNewLine +
                        "id [{1}]" + vbNewLine +
                        "boid [{2}]" + vbNewLine +
                        "status [{3}]" + vbNewLine +
                        "sales document id [{4}]",
                        tDataCheck.RowCount,
                        tDataCheck.GetValueAsInt64(0, "Service_ID"),
                        tDataCheck.GetValueAsInt64(0, "Service_BOID"),
                        tDataCheck.GetValueAsInt64(0, "Service_Status_Dimension_ID"),
                        tDataCheck.GetValueAsInt64(0, "Service_SalesDocument_ID")
                    )
                )
            End If

            Dim tSelectResult As Table = Nothing
            ' The grouping type decides how many lines are produced and which columns exist: only
            ' the default branch returns Service_DateStart and Service_Remarks, and the
            ' per-product branch has no Service_Personnel_ID.
            Select Case GroupingType
                Case Constants.Sales.Dimensions.ServiceAggregationMaximum.ID
                    ' All unbilled selected services collapse into one row: the summed clearable
                    ' amount as price, quantity 1, and MAX of product, project and currency. If
                    ' the services span several projects, only one project ID survives.
                    tSelectResult = GetTable(
                        "SELECT MAX(Service_Product_ID) AS Service_Product_ID, 1 AS Service_Clearable_Quantity, SUM(Service_Clearable_Amount) AS Service_Prize, MAX(Project_ID) AS Project_ID, MAX(Project_Currency_ID) AS Project_Currency_ID " &
                        "FROM terpServices INNER JOIN terpProjects ON Service_Project_ID = Project_ID " &
                        "WHERE Service_SalesDocument_ID IS NULL AND Service_ID IN  (" & OnlyIDs & ")")

                Case Constants.Sales.Dimensions.ServiceAggregationByProductAndEmployee.ID
                    ' Groups by project, product and employee. Flat-rate services count as
                    ' quantity 1, and the price is total amount divided by total quantity, or 0
                    ' when that quantity is 0. For example, a service with quantity 2 and amount
                    ' 100 plus a flat-rate service with amount 50 give quantity 3 and price 50.
                    tSelectResult =
                        GetTable("SELECT tSumServices.*, Product_Code, Project_ID, Project_Currency_ID " &
                            "FROM terpProducts INNER JOIN " &
                            "(SELECT Service_Project_ID, Service_Product_ID, SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) AS Service_Clearable_Quantity, " &
                            "CASE WHEN SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END)=0 THEN 0 ELSE SUM(Service_Clearable_Amount)/SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) END AS Service_Prize, " &
                            "Service_Personnel_ID " &
                            "FROM terpServices INNER JOIN terpProductsVariants ON Service_Product_ID = ProductVariant_ID " &
                            "WHERE Service_ID IN (" & OnlyIDs & ") " &
                            "GROUP BY Service_Project_ID, Service_Product_ID, Service_Personnel_ID) tSumServices ON Service_Product_ID=Product_ID " &
                            "LEFT JOIN terpProductsVariantsPrizes ON Service_Product_ID = ProductVariantPrize_ID " &
                            "INNER JOIN terpProjects ON tSumServices.Service_Project_ID = Project_ID  " &
                            "ORDER BY Product_Code"
                        )

                    'Translate CaseExpression on Client
                    tSelectResult.Columns.AddRelated("TranslatedService_Personnel_ID", "Service_Personnel_ID", "Medium", "Service_Personnel_ID", Portal)

                    ' Sorted on the client by product code, then by the translated employee name.
                    tSelectResult.SortIndexes.Add("Product_Code")
                    tSelectResult.SortIndexes.Add("TranslatedService_Personnel_ID")
                    tSelectResult.SortIndexes.Sort()

                ' Same aggregation as the product-and-employee branch without the variant join,
                ' but sorted by employee first, then product code.
                Case Constants.Sales.Dimensions.ServiceAggregationByEmployeeAndProduct.ID
                    tSelectResult = GetTable(
                            "SELECT tSumServices.*, Product_Code, Project_ID, Project_Currency_ID " &
                            "FROM terpProducts INNER JOIN " &
                            "(SELECT Service_Project_ID, Service_Product_ID, SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) AS Service_Clearable_Quantity, " &
                            "CASE WHEN SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END)=0 THEN 0 ELSE SUM(Service_Clearable_Amount)/SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) END AS Service_Prize, " &
                            "Service_Personnel_ID " &
                            "FROM terpServices " &
                            "WHERE Service_ID IN (" & OnlyIDs & ") " &
                            "GROUP BY Service_Project_ID, Service_Product_ID, Service_Personnel_ID) tSumServices ON Service_Product_ID=Product_ID " &
                            "LEFT JOIN terpProductsVariantsPrizes ON Service_Product_ID = ProductVariantPrize_ID " &
                            "INNER JOIN terpProjects ON tSumServices.Service_Project_ID = Project_ID " &
                            "ORDER BY Product_Code")

                    'Translate CaseExpression on Client
                    tSelectResult.Columns.AddRelated("TranslatedService_Personnel_ID", "Service_Personnel_ID", "Medium", "Service_Personnel_ID", Portal)

                    tSelectResult.SortIndexes.Add("TranslatedService_Personnel_ID")
                    tSelectResult.SortIndexes.Add("Product_Code")
                    tSelectResult.SortIndexes.Sort()

                ' Groups only by project and product, so lines of different employees merge into
                ' one line per product.
                Case Constants.Sales.Dimensions.ServiceAggregationByProduct.ID
                    tSelectResult = GetTable(
                            "SELECT tSumServices.*, Project_ID, Project_Currency_ID " &
                            "FROM terpProducts INNER JOIN " &
                            "(SELECT Service_Project_ID, Service_Product_ID, SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) AS Service_Clearable_Quantity, " &
                            "CASE WHEN SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END)=0 THEN 0 ELSE SUM(Service_Clearable_Amount)/SUM(CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END) END AS Service_Prize " &
                            "FROM terpServices " &
                            "WHERE Service_ID IN (" & OnlyIDs & ") " &
                            "GROUP BY Service_Project_ID, Service_Product_ID) tSumServices ON Service_Product_ID=Product_ID " &
                            "LEFT JOIN terpProductsVariantsPrizes ON Service_Product_ID = ProductVariantPrize_ID " &
                            "INNER JOIN terpProjects ON tSumServices.Service_Project_ID = Project_ID " &
                            "ORDER BY Product_Code")

                Case Else
                    ' One line per unbilled service. Flat-rate services use their clearable amount
                    ' as price and quantity 1; others use their own price and clearable quantity.
                    tSelectResult = GetTable(
                            "SELECT Service_Product_ID, Project_ID, Project_Currency_ID, " &
                            "CASE WHEN Service_IsFlatrate=1 THEN 1 ELSE Service_Clearable_Quantity END AS Service_Clearable_Quantity, " &
                            "CASE WHEN Service_IsFlatrate=1 THEN Service_Clearable_Amount ELSE Service_Prize END AS Service_Prize, " &
                            "Service_Personnel_ID, Service_DateStart, Service_Remarks " &
                            "FROM terpServices INNER JOIN terpProjects ON Service_Project_ID = Project_ID " &
                            "LEFT JOIN terpProductsVariantsPrizes ON Service_Product_ID = ProductVariantPrize_ID " &
                            "WHERE Service_SalesDocument_ID IS NULL AND Service_ID IN (" & OnlyIDs & ") " &
                            "ORDER BY Service_DateStart")

                    'Translate CaseExpression on Client
                    tSelectResult.Columns.AddRelated("TranslatedService_Personnel_ID", "Service_Personnel_ID", "Medium", "Service_Personnel_ID", Portal)

                    tSelectResult.SortIndexes.Add("Service_DateStart")
                    tSelectResult.SortIndexes.Add("TranslatedService_Personnel_ID")
                    tSelectResult.SortIndexes.Sort()
            End Select

            ' With no rows the list stays empty and the node order is left unchanged.
            If tSelectResult.RowCount > 0 Then
                Dim AccountingDetailID = CLng(Properties("Runtime_AccountingDetail_ID").Value)
                Dim tNodeOrder = CDec(Properties("Runtime_DropTarget_NodeOrder").Value)
                Dim tDropTargetStep = CDec(Properties("Runtime_DropTarget_NodeOrderStep").Value)
                For i As Integer = 0 To tSelectResult.RowCount - 1
                    ' Each row gets a new item created by the parent document, which must be a
                    ' DocumentBase for this cast to succeed.
                    Dim bi = CType(Parent, DocumentBase).CreateDocumentItem

                    bi.Properties("SalesDocumentItem_Product_ID").Value =
                                tSelectResult.GetValue(i, "Service_Product_ID")
                    bi.Properties("SalesDocumentItem_ProductVariant_ID").Value =
                                tSelectResult.GetValue(i, "Service_Product_ID")

                    bi.Properties("SalesDocumentItem_Quantity").Value =
                                tSelectResult.GetValue(i, "Service_Clearable_Quantity")

                    ' These columns exist only in the per-service query, so delivery date and
                    ' description are filled only in that mode.
                    If tSelectResult.Columns.Exists("Service_DateStart") Then
                        bi.Properties("SalesDocumentItem_DeliveryDate").Value = CDate(tSelectResult.GetValue(i, "Service_DateStart"))
                    End If

                    If tSelectResult.Columns.Exists("Service_Remarks") Then
                        bi.Properties("SalesDocumentItem_Description").Value = CStr(tSelectResult.GetValue(i, "Service_Remarks"))
                    End If

                    bi.Properties("SalesDocumentItem_Prize").Value =
                                CDec(tSelectResult.GetValue(i, "Service_Prize"))

                    ' For maximum aggregation and for the grouping found by GUID, the personnel on
                    ' the item is left as it is.
                    If GroupingType = Portal.GetItemIDbyGUID("4c404d75-95cc-41b7-8b7a-76090eb90863") Or
                       GroupingType = Constants.Sales.Dimensions.ServiceAggregationMaximum.ID Then
                        'don't overide Service_Personnel
                    Else
                        bi.Properties("SalesDocumentItem_Personnel_ID").Value =
                                CLng(tSelectResult.GetValue(i, "Service_Personnel_ID"))
                    End If
                    Dim prjCurrencyID As Long = CLng(tSelectResult.GetValue(i, "Project_Currency_ID"))
                    Dim prjID As Long = CLng(tSelectResult.GetValue(i, "Project_ID"))

                    ' The row index is passed so each line takes the next node-order step after
                    ' the drop target.
                    CreateDocumentLine(bi, prjCurrencyID, i, tDocumentCurrencyID, tDocumentCurrRate, tDocumentCompanyId, tDocumentDate, tDocumentInputCurrRate, GroupingType, prjID)

                    tList.Add(bi)
                Next
                ' Moves the stored order past the rows just added, so a later transfer appends
                ' behind them.
                Properties("Runtime_DropTarget_NodeOrder").Value =
                    tNodeOrder + (tSelectResult.RowCount * tDropTargetStep)
            End If
            Return tList
        End Function

        Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
            MyBase.OnSyncUIState(reason)

            If reason IsNot Nothing Then
                Select Case reason.Name
                    ' A new project changes which services the grid should show, so it is
                    ' reloaded.
                    Case "Runtime_Project_ID"
                        CType(Host.Control("TreeGrid1"), TreeGrid).RefreshData()
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Derived forms can return False to keep the form open after a successful transfer.
        ''' </summary>
        Protected Overridable Function ShouldBeClosedAfterTransfer() As Boolean
            Return True
        End Function
    End Class

End Namespace

' Manages purchase demand items for product variants as a business object. When a demand's
' account, variant or due date changes, a single SQL query fetches the supplier, procurement times
' and warehouses, and fills in account, warehouse and order deadline. On delete, items in Ordered
' status are refused, and other items get a deferred delete plus a status update, so they go to
' the recycle bin. On save, database checks are queued for account, product and warehouse against
' the company and site. Layout shows the deletion details as history entries and sets read-only by
' status.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global

Namespace Purchase
Public Class ProductDemand
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        'record remark when DemandItem has been deleted
        Dim lUser = CLng(Properties("ProductVariantDemandItem_Delete_User_ID").Value)
        ' A nonzero user ID converts to True, so a history entry is added only when a deleting
        ' user was recorded and the cache resolves a non-empty text for that user.
        If lUser Then
            Dim sUser As String
            sUser = Portal.Cache.GetItemTextMedium(lUser)
            If sUser <> "" Then
                Host.AddHistoryEntry("DeleteUser", GetCaptionByKey("*_RecycleBin_User_ID") & ": " & sUser, "msgbox2")
            End If
        End If

        ' Each of the three deletion fields is shown on its own, so a partly filled record still
        ' shows whatever is present.
        Dim sReason As String = CStr(Properties("ProductVariantDemandItem_DeleteReason").Value)
        If sReason <> "" Then
            Host.AddHistoryEntry("DeleteReason", GetCaptionByKey("*Document_DeleteReason") & ": " & sReason, "msgbox2")
        End If

        Dim dDate As Date = CDate(Properties("ProductVariantDemandItem_DateDelete").Value)
        ' Comparing with Nothing tests for the default Date value, meaning no deletion date was
        ' stored.
        If dDate <> Nothing Then
            Host.AddHistoryEntry("DeleteDate", GetCaptionByKey("*Document_DateDelete") & ": " & dDate.ToString("D"), "msgbox2")
        End If
    End Sub

    ''' <summary>
    ''' An item that the base class left editable stays editable only while its status is one of the
    ''' two dimension items resolved from the GUIDs; any other status forces read-only.
    ''' </summary>
    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()
        If Not [ReadOnly] Then
            Dim lStatus As Long = CLng(Properties("ProductVariantDemandItem_Status_Dimension_ID").Value)
            If lStatus <> Portal.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df") AndAlso
               lStatus <> Portal.GetItemIDbyGUID("2eef1014-b271-4339-8847-1032f8d1310e") Then
                [ReadOnly] = True
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        ' The whole recalculation is skipped while property-changed notifications are suppressed,
        ' so programmatic bulk loads do not trigger the lookup query.
        If Not Properties.SuppressPropertyChanged Then
            Select Case sender.Name
                ' All three triggers run the same lookup, because supplier, warehouse and deadline
                ' all depend on variant, account and due date together.
                Case "ProductVariantDemandItem_Account_ID", "ProductVariantDemandItem_ProductVariant_ID", "ProductVariantDemandItem_DateDue"
                    Dim lProductVariant As Long = CLng(Properties("ProductVariantDemandItem_ProductVariant_ID").Value)
                    Dim lAccount As Long = CLng(Properties("ProductVariantDemandItem_Account_ID").Value)
                    Dim lCompany As Long = CLng(Properties("ProductVariantDemandItem_Company_ID").Value)
                    Dim lCompanySite As Long = CLng(Properties("ProductVariantDemandItem_CompanySite_ID").Value)

                    'Fetch Account From Product Search
                    Dim sSQL As String = "SELECT COALESCE(ProductVariantAccount_ProcurementTime,ProductVariant_ProcurementTime) AS ProcurementTime,"
                    ' COALESCE makes the supplier-specific procurement times win over the
                    ' variant's own times whenever the account row supplies them.
                    sSQL &= " COALESCE(ProductVariantAccount_ProcurementSecurityTime,ProductVariant_ProcurementSecurityTime) AS ProcurementSecurityTime,"
                    sSQL &= " ProductVariantAccount_Account_ID, ProductVariantAccount_Warehouse_ID"

                    ' The variant's default warehouse for the demand's company and site is fetched
                    ' in the same query so it can be used even when no supplier row matches.
                    sSQL &= ", ProductVariantWarehouse_Warehouse_ID"

                    sSQL &= " FROM terpProductsVariants"
                    sSQL &= " LEFT JOIN terpProductsVariantsAccounts ON ProductVariantAccount_ProductVariant_ID = ProductVariant_ID"
                    ' Only supplier rows whose BOID belongs to the configured business object
                    ' group are joined.
                    sSQL &= " AND ProductVariantAccount_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("02e89eae-c57a-4517-beab-f64621c10de6").MembersID & ")"

                    ' A new variant, or a demand with no account yet, falls back to the variant's
                    ' main supplier; otherwise the lookup is narrowed to the account already
                    ' chosen.
                    If sender.Name = "ProductVariantDemandItem_ProductVariant_ID" OrElse lAccount = 0 Then
                        sSQL &= " AND ProductVariantAccount_MainSupplier = 1"
                    Else
                        sSQL &= " AND ProductVariantAccount_Account_ID = " & lAccount
                    End If

                    'join warehouses
                    sSQL &= " LEFT JOIN twofProductsVariantsWarehouses ON ProductVariantWarehouse_ProductVariant_ID=ProductVariant_ID" &
                        " AND ProductVariantWarehouse_Company_ID=" & lCompany & " AND ProductVariantWarehouse_CompanySite_ID=" & lCompanySite


                    ' Only the first row of the result is read below, so any extra join rows are
                    ' ignored.
                    sSQL &= " WHERE ProductVariant_ID = " & lProductVariant
                    Dim Table = GetTable(sSQL)
                    If Table IsNot Nothing AndAlso Table.RowCount > 0 Then
                        Dim lAccount2 As Object = CLng(Table.GetValue(0, "ProductVariantAccount_Account_ID"))
                        ' A zero account means no matching supplier row was found, so neither the
                        ' account nor the deadline is touched.
                        If lAccount2 <> 0 Then
                            If lAccount2 <> lAccount Then
                                ' The account and its warehouse are written only when the supplier
                                ' differs from the current one, which avoids overwriting a
                                ' warehouse the user already picked for the same account.
                                Properties("ProductVariantDemandItem_Account_ID").ManagedValue = lAccount2

                                Dim lWarehouse = CLng(Table.GetValue(0, "ProductVariantAccount_Warehouse_ID"))
                                ' The supplier's warehouse is accepted only if its company site,
                                ' read from the cache, equals the demand's site.
                                If Portal.Cache.GetItemID(lWarehouse, "[{Warehouse_CompanySite_ID}]") = lCompanySite Then
                                    Properties("ProductVariantDemandItem_Warehouse_ID").Value = lWarehouse
                                End If
                            End If

                            If Not Properties("ProductVariantDemandItem_DateDue").IsEmpty Then
                                ' The deadline is the due date minus the total lead time, for
                                ' example due on the 20th with 10 procurement days and 2 security
                                ' days gives an order deadline on the 8th.
                                Dim dProcurementTime As Decimal = CDec(Table.GetValue(0, "ProcurementTime")) + CDec(Table.GetValue(0, "ProcurementSecurityTime"))
                                Properties("ProductVariantDemandItem_DateOrderDeadline").ManagedValue = CDate(Properties("ProductVariantDemandItem_DateDue").Value).AddDays(-dProcurementTime)
                            End If
                        End If

                        'even if accounts dont mach we want it to define warehouse
                        Dim lDefaultWarehouse As Long = CLng(Table.GetValue(0, "ProductVariantWarehouse_Warehouse_ID"))
                        ' The site's default warehouse fills only an empty warehouse field and
                        ' only if that warehouse belongs to the demand's company site.
                        If lDefaultWarehouse <> 0 AndAlso CLng(Properties("ProductVariantDemandItem_Warehouse_ID").Value) = 0 AndAlso
                            Portal.Cache.GetItemID(lDefaultWarehouse, "[{Warehouse_CompanySite_ID}]") = lCompanySite Then
                            Properties("ProductVariantDemandItem_Warehouse_ID").Value = lDefaultWarehouse
                        End If
                    End If

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs only for interactive soft deletes that are neither unchecked nor forced, and replaces
    ''' the physical delete with a recycle-bin status change; throwing BW2CancelledException stops
    ''' the delete.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
        If Not DeleteInfo.IsDeletingUnchecked AndAlso
           Not DeleteInfo.HardDelete AndAlso
           DeleteInfo.Portal.Application.Interactive AndAlso
           Not DeleteInfo.IsForceDelete(ItemID) Then
            Dim CallerInfo = TryCast(DeleteInfo.CustomItem("ActionCallerInfo"), ActionCallerInfo)
            If CallerInfo IsNot Nothing Then
                If TypeOf CallerInfo.CallingObject Is Controls.TreeGrid Then
                    ' For a multi-selection in a tree grid, all selected items are checked once on
                    ' the first call instead of once per item.
                    If CallerInfo.IsFirst Then
                        Dim lArr As Long() = DirectCast(CallerInfo.CallingObject, Controls.TreeGrid).GetSelectedIDs
                        Dim sIDs As String = ""
                        ' With an empty selection the upper bound is -1, the loop does not run and
                        ' sIDs stays empty; for IDs 5 and 7 it becomes "5,7".
                        Dim lMax As Integer = lArr.GetUpperBound(0)
                        For i = 0 To lMax
                            If i = lMax Then
                                sIDs &= lArr(i)
                            Else
                                sIDs &= lArr(i) & ","
                            End If
                        Next

                        ' NULL keeps the IN clause valid when nothing is selected, and it matches
                        ' no rows, so the count is zero.
                        If sIDs = "" Then sIDs = "NULL"
                        Dim objCount As Object = BOI.Portal.GetSQLValue("SELECT COUNT(*) FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_Status_Dimension_ID=" &
                                      SalesPurchaseBase.DemandItemStatus.ID.Ordered & " AND ProductVariantDemandItem_ID IN (" & sIDs & ")")
                        If CInt(objCount) Then
                            DeleteInfo.Portal.Application.StartItem.MsgBox("CompletedDemandsSelected")
                            ' Answering No on the caller stops the remaining items of the
                            ' multi-action as well as this one.
                            CallerInfo.MultiActionAnswer = Forms.MessageBoxButton.No
                            Throw New BW2CancelledException
                        End If
                    End If
                Else
                    ' A single item from a non-grid caller is refused when its stored status is
                    ' Ordered.
                    If BOI.Portal.GetSQLValue("SELECT ProductVariantDemandItem_Status_Dimension_ID FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_ID=" & ItemID) =
                       SalesPurchaseBase.DemandItemStatus.ID.Ordered Then
                        DeleteInfo.Portal.Application.StartItem.MsgBox("CompletedDemandsSelected")
                        Throw New BW2CancelledException
                    End If
                End If
            Else
                If BOI.Portal.GetSQLValue("SELECT ProductVariantDemandItem_Status_Dimension_ID FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_ID=" & ItemID) =
                       SalesPurchaseBase.DemandItemStatus.ID.Ordered Then
                    DeleteInfo.Portal.Application.StartItem.MsgBox("CompletedDemandsSelected")
                    Throw New BW2CancelledException
                End If
            End If

            'Change status to 19 - deleted
            Dim sReason As String = DeleteInfo.GetDeleteReason()
            ' The recycle-bin flag and the deferred delete are registered before the status update
            ' script is queued.
            DeleteInfo.CustomItem("RecyleBin." & ItemID) = True
            DeleteInfo.DeleteLater(ItemID, BOI.ID)
            Dim sSQL As String = "UPDATE terpProductsVariantsDemandsItems SET "
            sSQL &= "ProductVariantDemandItem_Status_Dimension_ID=" & SalesPurchaseBase.DemandItemStatus.ID.Deleted
            sSQL &= ",ProductVariantDemandItem_DeleteReason='" & CDBStr(sReason) & "'"
            ' Today's date is written in short-date form, with no time part.
            sSQL &= ",ProductVariantDemandItem_DateDelete=" & BusinessProperty.GetTimeStamp(Date.Today, DateFormat.ShortDate)
            sSQL &= ",ProductVariantDemandItem_Delete_User_ID=" & BOI.Portal.User.ID
            ' The extra condition on Ordered status keeps the update from touching an item that
            ' became Ordered after the checks above.
            sSQL &= " WHERE ProductVariantDemandItem_ID=" & ItemID &
            " AND ProductVariantDemandItem_Status_Dimension_ID <> " & SalesPurchaseBase.DemandItemStatus.ID.Ordered
            DeleteInfo.AdditionalDBScript.AddSQL(sSQL)
            ' The queued update script goes out with the delete server event for this item and
            ' business object.
            BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.DeleteEvent, ItemID, BOI.ID, BOI.Portal.User.ID, Long.MaxValue)

        End If
    End Sub

    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        ' The security and warehouse checks are added only when the cache holds more than one ID
        ' for this GUID.
        If Portal.Cache.GetCachedIDs("73282322-ad0b-4ad0-a08c-4af49deee133").Count > 1 Then

            ' The account check runs for new items or when account or company changed, and only
            ' when an account is set.
            If Me.ID = 0 OrElse Properties("ProductVariantDemandItem_Account_ID").HasChanged OrElse Properties("ProductVariantDemandItem_Company_ID").HasChanged Then
                If CLng(Properties("ProductVariantDemandItem_Account_ID").Value) <> 0 Then

                    'Only check if there is entry in the security settings for that item, and the item IS active
                    dbs.AddMark("SalesPurchaseDocumentAccountSecurity")
                    ' The query returns the account only when its item security is active, some
                    ' security setting exists for the BOID resolved from the GUID, and none links
                    ' it to the demand's company; since the check is of type Empty, a returned row
                    ' makes the check fail.
                    Dim sCheck As String = "SELECT Account_ID FROM terpAccounts WHERE " & _
                                "Account_ID = " & CLng(Properties("ProductVariantDemandItem_Account_ID").Value) & " AND " & _
                                "Account_ItemSecurityActive = 1 AND " & _
                                "NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE " & _
                                    "ItemSecuritySetting_Item_ID = Account_ID AND " & _
                                    "ItemSecuritySetting_Related_Item_ID = " & CLng(Properties("ProductVariantDemandItem_Company_ID").Value) & ") AND " & _
                                "EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE " & _
                                    "ItemSecuritySetting_Item_ID = Account_ID AND " & _
                                    "ItemSecuritySetting_BOID = " & Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519") & ")"

                    dbs.AddCheck(CheckType.Empty, sCheck)
                    dbs.AddMark()

                End If
            End If

            If Me.ID = 0 OrElse Properties("ProductVariantDemandItem_Product_ID").HasChanged OrElse Properties("ProductVariantDemandItem_Company_ID").HasChanged Then
                Dim lProductID As Long = CLng(Properties("ProductVariantDemandItem_Product_ID").Value)
                If lProductID <> 0 Then

                    'Only check if security settings are defined AND item is an active item
                    dbs.AddMark("SalesPurchaseDocumentProductSecurity")
                    ' Same rule as the account check, applied to the product against the demand's
                    ' company.
                    Dim sCheck As String = "SELECT Product_ID FROM terpProducts WHERE " & _
                                "Product_ID = " & lProductID & " AND " & _
                                "Product_ItemSecurityActive = 1 AND " & _
                                "NOT EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE " & _
                                    "ItemSecuritySetting_Item_ID = Product_ID AND " & _
                                    "ItemSecuritySetting_Related_Item_ID = " & CLng(Properties("ProductVariantDemandItem_Company_ID").Value) & ") AND " & _
                                "EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE " & _
                                    "ItemSecuritySetting_Item_ID = Product_ID AND " & _
                                    "ItemSecuritySetting_BOID = " & Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519") & ")"

                    dbs.AddCheck(CheckType.Empty, sCheck)
                    dbs.AddMark()

                End If
            End If

            If Me.ID = 0 OrElse Properties("ProductVariantDemandItem_Warehouse_ID").HasChanged OrElse Properties("ProductVariantDemandItem_CompanySite_ID").HasChanged Then
                Dim lWarehouse = CLng(Properties("ProductVariantDemandItem_Warehouse_ID").Value)
                If lWarehouse <> 0 Then

                    dbs.AddMark("SalesPurchaseDocumentWarehouseCompanySite")
                    ' A row comes back only when the chosen warehouse belongs to a different
                    ' company site than the demand, which the Empty check rejects.
                    Dim sCheck As String = "SELECT Warehouse_ID FROM terpWarehouses WHERE " & _
                                "Warehouse_ID = " & lWarehouse & " AND " & _
                                "Warehouse_CompanySite_ID <> " & CLng(Properties("ProductVariantDemandItem_CompanySite_ID").Value)

                    dbs.AddCheck(CheckType.Empty, sCheck)
                    dbs.AddMark()

                End If
            End If

        End If
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' Only new demands are prefilled from the company selector, and only when the user has
        ' Warehouse permission on both the current company and the current site.
        If ID = 0 AndAlso KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then

            Dim cache As KnowledgeDesktopUtils.CurrentCompanySelectorCache = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance

            Dim CompanyID As Integer = cache.CurrentUserCompany
            Dim CompanySiteID As Integer = cache.CurrentUserCompanySite

            If cache.DoesUserHaveCompanyPermission(CompanyID, "Warehouse") And cache.DoesUserHaveCompanySitePermission(CompanySiteID, "Warehouse") Then
                Properties("ProductVariantDemandItem_Company_ID").Value = CompanyID
                Properties("ProductVariantDemandItem_CompanySite_ID").Value = CompanySiteID
            End If

        End If
    End Sub

    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        ' Reads the current, possibly unsaved, status value, so it reports a deletion pending in
        ' this edit.
        Return Properties("ProductVariantDemandItem_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Warehouse.Dimensions.DemandStatusDeleted.Id
    End Function

    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        ' Reads the original value, so it reports whether the item was already deleted when it was
        ' loaded.
        Return CLng(Properties("ProductVariantDemandItem_Status_Dimension_ID").OriginalValue) = Nortavex.Business.Constants.Warehouse.Dimensions.DemandStatusDeleted.Id
    End Function

End Class
End Namespace

' Drives an arrival (goods receipt) purchase document through editing, release, deletion and
' exclusion from average price calculation. Release sets the document to closed and saves it with
' the saving flag on. That flag makes the save step queue warehouse place items for the arrival's
' product lines in the same script. UpdateToolBar decides which menus are active from the edit
' status and the stored lines. Closing an unsaved document prompts the user to release it, discard
' it (which deletes it) or cancel. A cancel flag set there stops the pending close once.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos

Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database

Namespace Purchase.Documents

    Public Class Arrival

        Inherits DocumentBase

        ''' <summary>
        ''' True only while Release is saving; it enables warehouse place creation in OnSaveInternal
        ''' and skips the prompt in OnCheckForSave.
        ''' </summary>
        Protected m_saving As Boolean = False
        ''' <summary>
        ''' When set, the next OnClose is cancelled and the flag is cleared.
        ''' </summary>
        Protected m_cancelled As Boolean = False
        ''' <summary>
        ''' Set after SaveAndClose succeeds in Release; if it is still False, the Finally block
        ''' restores the editing statuses.
        ''' </summary>
        Protected m_CouldSave As Boolean = False


#Region "startup events"

        ''' <summary>
        ''' Registers the three menus that the toolbar and UpdateToolBar refer to by key.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("Release", "Release", "item_released", "")
            Menus.Add("Cancel", "Cancel", "delete", "")
            Menus.Add("ExcludeFromPriceCalculation", "PurchaseDocument_ExcludedFromAveragePrice", "LogProductsPrize", "")
        End Sub

        Protected Overrides Sub OnLayout()
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Add(Menus.Item("Release"), True)
            Host.ToolBar.Add(Menus.Item("Cancel"), True)
            Dim CID As Integer = Host.ToolBar.AddCell()
            ' The price exclusion menu is placed in its own toolbar cell.
            Host.ToolBar.Add(Menus.Item("ExcludeFromPriceCalculation"), True, CID)
            UpdateToolBar()
            ' The warehouse is locked whenever Release is enabled, that is, while the document is
            ' being edited, is saved and has at least one qualifying line.
            Properties.Item("PurchaseDocument_Warehouse_ID").ReadOnly = Menus.Item("Release").Enabled
        End Sub

        Protected Overrides Sub SetUserValidationRulesSQL()
            MyBase.SetUserValidationRulesSQL()
            ' Companies are limited to those the user's Warehouses role allows.
            Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "[{SQLTemplate.Company.WhereAllowROLE(ROLE=Warehouses)}]"
            Dim TagCompanyID As String = Prefix & "Document_Company_ID"
            ' The site must belong to the chosen company, or any site passes while the company is
            ' 0; either way the Warehouses role check applies.
            Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" & TagCompanyID & "}]=0 OR CompanySite_Company_ID = [{" & TagCompanyID & "}]) AND [{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Warehouses)}]"
        End Sub

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            ' The toolbar is refreshed only once a host is attached.
            If Not Host Is Nothing Then
                UpdateToolBar()
            End If
            ' The warehouse lock depends on the Release menu, so it is applied only once that menu
            ' exists.
            If Menus.KeyExists("Release") Then
                Properties.Item("PurchaseDocument_Warehouse_ID").ReadOnly = Menus.Item("Release").Enabled
            End If
        End Sub
#End Region

#Region "menu handling"

        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "Cancel"
                    If MsgBox("ReallyDeleteArrival", , MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) = MessageBoxButton.Yes Then
                        ' A document never saved (ID 0) is just closed; a stored one is deleted.
                        If ID = 0 Then
                            Me.Close()
                        Else
                            Delete()
                        End If
                    End If
                Case "Release"
                    ' Both statuses are set to closed before saving, so the save writes a released
                    ' document.
                    Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Closed
                    Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.Closed
                    ' The saving flag makes OnSaveInternal create warehouse places, and it makes
                    ' OnCheckForSave skip its prompt during this save.
                    Me.m_saving = True
                    Me.Silent = True
                    Try
                        Me.SaveAndClose()
                        Me.m_CouldSave = True
                    Catch BW2DataException As BW2DataException
                        Me.OnDataException(BW2DataException)
                    Catch ex As Exception
                        Me.MsgBox(ex.Message)
                    Finally
                        Me.Silent = False
                        Me.m_saving = False
                        ' If the save failed, the statuses go back to editing/in process, so the
                        ' document stays editable.
                        If Not Me.m_CouldSave Then
                            Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
                            Properties.Item("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentStatus.ID.InProcess
                        End If
                    End Try
                Case "ExcludeFromPriceCalculation"
                    ' Exclusion is allowed only for a stored document whose edit status is closed;
                    ' otherwise an exception is thrown.
                    If ID = 0 OrElse CLng(Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").Value) <> SalesPurchaseBase.DocumentEditStatus.ID.Closed Then
                        Throw New InvalidOperationException("Arrival document should be saved and should be closed in order to be excluded from the price calculation")
                    End If
                    Properties.Item("PurchaseDocument_ExcludedFromAveragePrice").ManagedValue = 1
                    Me.Save()
            End Select
        End Sub

#End Region

#Region "delete the whole document"

        Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        End Sub

        ''' <summary>
        ''' Prompts the user unless sub requests are suppressed or Release is saving. With Release
        ''' enabled the choices are save, discard or cancel. Otherwise only discard or cancel is
        ''' offered.
        ''' </summary>
        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            If Not SuppressSubRequests AndAlso Me.m_saving = False Then
                Dim MsgRes As MessageBoxButton
                If Menus("Release").Enabled Then
                    MsgRes = MsgBox("SaveDiscardChangesCancel", "Save", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNoCancel, , "Save;DiscardChanges;Cancel")
                Else
                    MsgRes = MsgBox("DiscardChangesCancel", , MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel, , "DiscardChanges;Cancel")
                End If
                Select Case MsgRes
                    Case MessageBoxButton.Yes
                        ' Choosing Save runs Release, which saves and closes the document itself.
                        ' The cancel flag then stops the close that triggered this prompt, and
                        ' DontSave skips another save.
                        Menus("Release").Click()
                        Me.m_cancelled = True
                        DontSave = True
                    Case MessageBoxButton.OK, MessageBoxButton.No
                        ' Discarding deletes the whole arrival rather than just dropping unsaved
                        ' edits.
                        Delete()
                        DontSave = True
                    Case MessageBoxButton.Cancel
                        Me.m_cancelled = True
                        ' Cancel aborts the save or close by throwing, after flagging the pending
                        ' close to be cancelled.
                        Throw New BW2CancelledException("UserCancelled")
                End Select
            End If
            MyBase.OnCheckForSave(DontSave, Cancel)
        End Sub

#End Region

#Region "save"
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            ' Only the date part is compared, so any time today passes and any later day is
            ' rejected.
            If Properties("PurchaseDocument_Date").ValueAsDateTime.Date > Date.Today Then
                Throw New BW2InvalidDataException(Properties("PurchaseDocument_Date"), Properties("PurchaseDocument_Date").FindControl(), , GetCaptionByKey("ArrivalInvalidDate"))
            End If
        End Sub

        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            'Saving the arrival document > Need to create the warehouse places
            If Not SuppressSubRequests AndAlso m_saving Then
                Dim lID As Long = Portal.GetItemIDbyGUID(GUID_PURCHASE_LINE_PRODUCT)
                ' Reads this document's stored lines of the product line business object, joined
                ' to their variants for the warehouse flags.
                Dim SQL As String = "SELECT * FROM terpPurchaseDocumentsItems INNER JOIN terpProductsVariants ON PurchaseDocumentItem_ProductVariant_ID=ProductVariant_ID WHERE PurchaseDocumentItem_PurchaseDocument_ID=" & ID & " AND PurchaseDocumentItem_BOID=" & lID
                Dim tbl = GetTable(SQL)
                For i As Integer = 0 To tbl.RowCount - 1
                    Dim lQuantity As Decimal = tbl.GetValue(i, "PurchaseDocumentItem_Quantity")
                    Dim bRequireDelivery As Boolean = tbl.GetValue(i, "PurchaseDocumentItem_RequiresDelivery")
                    ' Lines with zero quantity or not requiring delivery get no warehouse place.
                    If lQuantity <> 0 Then
                        If bRequireDelivery Then
                            Dim bItemManaged As Boolean = tbl.GetValue(i, "ProductVariant_WarehousePlaceManaged")
                            Dim bRequireCharge As Boolean = tbl.GetValue(i, "ProductVariant_RequireChargeNumbers")
                            Dim bRequireSerial As Boolean = tbl.GetValue(i, "ProductVariant_RequireSerialNumbers")
                            Dim bRequiresIncomingControl As Boolean = tbl.GetValue(i, "ProductVariant_RequiresIncomingControl")

                            Dim lQuantityRow As Integer = 1
                            ' Serial numbered variants get one place per unit, each with quantity
                            ' 1; for example, quantity 3 gives three places of 1. Other variants
                            ' get a single place with the full quantity.
                            If bRequireSerial Then
                                lQuantityRow = Convert.ToInt32(lQuantity)
                                lQuantity = 1
                            End If
                            For u As Integer = 1 To lQuantityRow
                                Dim wpi As BusinessItem = Portal.CreateItem("ac8193bb-3f2e-4c0d-b046-376cefe43d85", True)

                                wpi.Properties("WarehousePlaceItem_Company_ID").ManagedValue = Properties("PurchaseDocument_Company_ID").Value
                                wpi.Properties("WarehousePlaceItem_CompanySite_ID").ManagedValue = Properties("PurchaseDocument_CompanySite_ID").Value
                                wpi.Properties("WarehousePlaceItem_Warehouse_ID").ManagedValue = Properties("PurchaseDocument_Warehouse_ID").Value

                                wpi.Properties("WarehousePlaceItem_Product_ID").ManagedValue = tbl.GetValue(i, "PurchaseDocumentItem_Product_ID")
                                wpi.Properties("WarehousePlaceItem_ProductVariant_ID").ManagedValue = tbl.GetValue(i, "PurchaseDocumentItem_ProductVariant_ID")
                                wpi.Properties("WarehousePlaceItem_DateIn").ManagedValue = Properties("PurchaseDocument_Date").Value
                                wpi.Properties("WarehousePlaceItem_Quantity").ManagedValue = lQuantity

                                wpi.Properties("WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID").ManagedValue = tbl.GetValue(i, "PurchaseDocumentItem_ID")
                                ' If any of charge numbers, serial numbers, place management or
                                ' incoming control is required, the place waits for control.
                                If bRequireCharge OrElse bRequireSerial OrElse bItemManaged OrElse bRequiresIncomingControl Then
                                    wpi.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = "ec94b45b-821a-4408-bfa9-96d5b5e53a11" ' dim_warehouse_place_status/Waiting for control
                                Else
                                    wpi.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = "a5ae5899-5495-4934-9618-51565742b1b8" ' dim_warehouse_place_status/prebooked
                                End If
                                wpi.SaveAndCloseToDBScript(dbs, False)
                            Next
                        End If
                    End If
                Next
            End If
            MyBase.OnSaveInternal(dbs, propertyResolver)
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            MyBase.OnClose(cancel)
            ' Consumes the cancel flag set in OnCheckForSave, so only one close is blocked.
            If m_cancelled Then
                cancel = True
                m_cancelled = False
            End If
        End Sub

#End Region

#Region "helper"
        ''' <summary>
        ''' Starts with all three menus disabled. Cancel is enabled while editing, and Release
        ''' additionally needs a stored document with at least one line of the listed business
        ''' objects. Price exclusion is enabled only when both others are off, for example on a
        ''' closed document.
        ''' </summary>
        Protected Overridable Sub UpdateToolBar()
            Try
                Menus.Item("Release").Enabled = False
                Menus.Item("Cancel").Enabled = False
                Menus.Item("ExcludeFromPriceCalculation").Enabled = False
                If CLng(Properties.Item("PurchaseDocument_Edit_Status_Dimension_ID").Value) = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
                    If (ID <> 0) AndAlso (CInt(GetSQLValue(ReplaceSQL("SELECT COUNT(*) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID=" & ID & " AND PurchaseDocumentItem_BOID IN ([{GetBusinessObjectMemberIDs(0a07906d-74f6-491f-8faf-8a8c899f7297)}])"))) > 0) Then
                        Menus.Item("Release").Enabled = True
                    End If
                    Menus.Item("Cancel").Enabled = True
                End If
                Menus.Item("ExcludeFromPriceCalculation").Enabled = Not Menus.Item("Cancel").Enabled AndAlso Not Menus.Item("Release").Enabled
            Catch ex As Exception
                ' Errors are logged, not rethrown, so menus disabled before the failure stay
                ' disabled.
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Arrivals always pass the financial account currency check.
        ''' </summary>
        Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Arrivals never require the bank account security check.
        ''' </summary>
        Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
            Return False
        End Function
    End Class

End Namespace

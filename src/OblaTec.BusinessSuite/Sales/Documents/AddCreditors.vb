' Dialog logic that lets the user pick purchase documents in the TGCreditors tree grid and turn
' them into items of the parent sales document. OnCreate sets up the menus and two runtime
' properties. OnMenuItemClick routes toolbar and context-menu keys to SaveCreditors or
' MarkNotChargeable, and OnHide stores the chosen product in user settings so that the next
' OnCreate restores it. Both actions read the grid's selected IDs, build one DBScript inside a
' transaction and write everything with a single Execute call.
Imports OblaTec.BW2Browser

Namespace Sales.Documents

Public Class AddCreditors
    Inherits BusinessSuiteBase

#Region "Create Dialog"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Menus.Add("SaveCreditors", "SaveCreditors", "additem", "")
        Me.Menus.Add("Close", "Close", "", "")
        Me.Menus.Add("MarkNotChargeable", "MarkNotChargeable", "Document7", "")
        ' MarkNotChargeable is reachable from the grid's context menu; OnFillToolBar does not put
        ' it on the toolbar.
        Me.AddMenuItemController("MarkNotChargeable", "TGCreditors", "Custom", BusinessObjects.BusinessItem.MenuItemControllerType.ContextMenu)

        ' Runtime_Account_ID is filled from the parent document below; Runtime_Product_ID is the
        ' product given to every item that SaveCreditors creates.
        Me.Properties.Add("Runtime_Account_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Dim Pr As BusinessObjects.BusinessProperty = Me.Properties.Add("Runtime_Product_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        Pr.BrowseGUID = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe"
        ' The validation rule limits the product to BOIDs in the configured business object group;
        ' it is built once here, so later group changes take effect on the next OnCreate.
        Pr.UserValidationRuleSQL = "Product_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("aa88bfc9-a73c-4687-ad8d-79909dac492e").MembersID & ")"
        Pr.RequiresValue = True

        ' The parent must expose SalesDocument_Account_ID with a numeric value, or CLng throws
        ' while the dialog is being created.
        Me.Properties.Item("Runtime_Account_ID").Value = CLng(Me.Parent.Properties.Item("SalesDocument_Account_ID").Value)
        ' The product chosen last time is restored here; OnHide writes the value back.
        Me.Properties.Item("Runtime_Product_ID").Value = UserSettings.GetLong("Runtime_Product_ID")
    End Sub
#End Region
#Region "On Fill Tool Bar"
    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        Me.Host.ToolBar.Add(Me.Menus.Item("SaveCreditors"), True, 0)
        Me.Host.ToolBar.AddSeparator()
        Me.Host.ToolBar.Add(Me.Menus.Item("Close"), True, 0)
        Me.Host.ToolBar.AddSeparator()
    End Sub
#End Region
#Region "On MenuItemClick"
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "SaveCreditors"
                ' SaveCreditors shows its own errors and returns normally, so the dialog closes
                ' after success, after failure, and when nothing was selected.
                Me.SaveCreditors()
                Me.Close()
            Case "Close"
                Me.Close()
            Case "MarkNotChargeable"
                Me.MarkNotChargeable()
        End Select
    End Sub
#End Region
#Region "On Hide"
    Protected Overrides Sub OnHide()
        MyBase.OnHide()
        ' OnHide persists the product for the next OnCreate; CLng expects the property to hold a
        ' value.
        UserSettings.SetValue("Runtime_Product_ID", CLng(Me.Properties.Item("Runtime_Product_ID").Value))
    End Sub
#End Region
#Region "MarkNotChargeable"
    Private Sub MarkNotChargeable()
        Try
            Dim TG As BW2Browser.Controls.TreeGrid = CType(Me.Host.Control("TGCreditors"), BW2Browser.Controls.TreeGrid)
            ' Selected IDs become an SQL IN list, e.g. IDs 4 and 9 give "IN (4,9)".
            Dim IDList As String = TextConverter.Join(TG.GetSelectedIDs(), ",")
            Dim dbs As Database.DBScript = Me.Portal.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_NotChargeable=1 WHERE PurchaseDocument_ID IN (" & IDList & ")")

            dbs.Execute()
            ' The grid is reloaded so it reflects the new NotChargeable flags.
            TG.RefreshData()
        Catch Ex As Exception
            Me.MsgBox(Ex.Message, "Prime", Forms.MessageBoxStyle.Critical, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
        End Try
    End Sub
#End Region
#Region "SaveCreditors"
    ''' <summary>
    ''' For each selected purchase document, SaveCreditors adds one item to the parent document and
    ''' links the purchase document to it. Every write is queued in dbs and nothing reaches the
    ''' database until Execute at the end.
    ''' </summary>
    Private Sub SaveCreditors()
        Try
            Dim dbs As Database.DBScript = Me.Portal.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            'CREDITORS => LINK TO DOCUMENT (SalesDocuments_ID)
            Dim TG As BW2Browser.Controls.TreeGrid = CType(Me.Host.Control("TGCreditors"), BW2Browser.Controls.TreeGrid)
            Dim CreditorIDList As String = TextConverter.Join(TG.GetSelectedIDs, ",")
            ' An empty selection returns before any statement is executed.
            If String.IsNullOrEmpty(CreditorIDList) Then Exit Sub
            Dim strPostFix As String = "SELECT PurchaseDocument_ID, PurchaseDocument_BOID, PurchaseDocument_Date, PurchaseDocument_Number, PurchaseDocument_AmountTotal, Account_LastName, Account_FirstName"
            strPostFix &= " FROM terpPurchaseDocuments INNER JOIN terpAccounts ON PurchaseDocument_Account_ID=Account_ID"
            strPostFix &= " WHERE PurchaseDocument_ID IN (" & CreditorIDList & ")"
            ' This ordering decides the order in which items are appended to the parent document.
            strPostFix &= " ORDER BY PurchaseDocument_Date, Account_LastName, Account_FirstName, PurchaseDocument_Number"
            Dim Table As Tools.Table = Me.GetTable(strPostFix)
            Dim lngPurchaseDocumentID As Int64
            Dim lngPurchaseDocumentBOID As Int64
            Dim dblPrice As Decimal
            Dim strDateDue As String
            Dim strNumber As String
            Dim strName As String
            For i As Integer = 0 To Table.RowCount - 1
                lngPurchaseDocumentID = CLng(Table.GetValue(i, "PurchaseDocument_ID"))
                lngPurchaseDocumentBOID = CLng(Table.GetValue(i, "PurchaseDocument_BOID"))
                dblPrice = CDec(Table.GetValue(i, "PurchaseDocument_AmountTotal"))
                strDateDue = CDate(Table.GetValue(i, "PurchaseDocument_Date")).ToShortDateString
                strNumber = CStr(Table.GetValue(i, "PurchaseDocument_Number"))
                strName = CStr(Table.GetValue(i, "Account_LastName")) & " " & CStr(Table.GetValue(i, "Account_FirstName"))
                'Adding Document Item
                Dim Item = CType(Me.Parent, DocumentBase).CreateDocumentItem()
                ' Explicit pricing and quantity 1 make the item price equal the computed amount
                ' below.
                Item.Properties("SalesDocumentItem_ExplicitPrizing").ManagedValue = True
                Item.Properties.Item("SalesDocumentItem_Product_ID").Value = CLng(Me.Properties("Runtime_Product_ID").Value)
                Item.Properties("SalesDocumentItem_Quantity").ManagedValue = 1
                Item.Properties("SalesDocumentItem_Name").Value = strDateDue & " " & strNumber & " " & strName

                Dim objTaxCalculator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Taxes.ITaxCalculator)(Nothing)
                ' The tax code is read after the product is set, so whatever default the item
                ' derives for that product is the one used.
                Dim taxCodeId As Long = Item.Properties("SalesDocumentItem_Taxcode_ID").ValueAsInt64
                ' For an inclusive tax code the purchase total is used as the price. Otherwise the
                ' GetTaxGross result is subtracted: if it returned 19 for a total of 119, the
                ' price would be 100.
                If objTaxCalculator.IsInclusive(taxCodeId) Then
                    Item.Properties("SalesDocumentItem_Prize").ManagedValue = dblPrice
                Else
                    Dim dc = objTaxCalculator.GetTaxGross(taxCodeId, dblPrice)
                    Item.Properties("SalesDocumentItem_Prize").ManagedValue = dblPrice - dc
                End If
                ' The item is saved into the shared script instead of being written immediately.
                Item.SaveAndCloseToDBScript(dbs, False)

                'Adding of Link for Creditor to Document
                dbs.AddLockItem(lngPurchaseDocumentID, lngPurchaseDocumentBOID)
                ' The update that links to Me.Parent.ID sits between lock and unlock of the
                ' purchase document, and its update server event is queued in the same script.
                dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_SalesDocument_ID=" & Me.Parent.ID & " WHERE PurchaseDocument_ID=" & lngPurchaseDocumentID)
                Portal.PostServerEvent(dbs, Global.OblaTec.BW2Global.ServerEventEnum.UpdateEvent, lngPurchaseDocumentID, lngPurchaseDocumentBOID, Long.MaxValue, Long.MaxValue, "", "")
                dbs.AddUnlockItem(lngPurchaseDocumentID, lngPurchaseDocumentBOID)
            Next
            ' A single Execute runs every item save and link update in the one transaction opened
            ' at the top.
            dbs.Execute()
        Catch Ex As Exception
            Me.MsgBox(Ex.Message, "Prime", Forms.MessageBoxStyle.Critical, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
        End Try
    End Sub
#End Region
End Class

End Namespace

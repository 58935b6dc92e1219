' Drives a product line on a sales document from creation through editing, saving and deletion.
' OnCreate links a new line to its parent document and, for a saved line, works out which kind of
' source document it came from. The property handlers keep the pricing flag, the warehouse and the
' stock warning in step with the user's edits. OnBeforeSave runs its checks in a fixed order, and
' most of them stop the save by throwing a cancel exception. The shared delete hook adds SQL to
' the delete script that reopens the source line and its document. A shared action links the
' selected lines to a maintenance object inside one transaction.
Option Explicit On
Imports System.Collections.Generic
Imports System.Linq
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Products
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Models
Imports Nortavex.ObjectModel
Imports Nortavex.Web.Shared
Imports Nortavex.Shared

Namespace Sales.Documents.Items

    ''' <summary>
    ''' A product line that belongs to a sales document. It builds on the shared sales/purchase
    ''' product item and adds sales-specific links to source documents, warehouse and stock
    ''' handling, and save and delete restrictions.
    ''' </summary>
    Public Class Product
        Inherits SalesPurchaseBase.Documents.Items.ProductBase

#Region " methods "

#Region " public methods "

        ''' <summary>
        ''' For a new line (ID = 0), the parent's document id is copied into the line's document
        ''' reference. For a saved line, the source link properties are probed in a fixed priority
        ''' order: delivery note, order, "Abo", offer, then rental. The first nonzero link sets
        ''' Source_ID and DocumentCode. If every link is zero, Source_ID ends as 0 and DocumentCode
        ''' is not touched.
        ''' </summary>
        Protected Overrides Sub OnCreate()

            MyBase.OnCreate()

            If ID = 0 AndAlso Parent IsNot Nothing Then
                If Parent.Properties.Exists("SalesDocument_ID") Then
                    Properties("SalesDocumentItem_SalesDocument_ID").Value = Parent.Properties("SalesDocument_ID").Value
                End If
            End If

            ' A nonzero ID converts to True, so this block runs only for lines already stored.
            If ID Then

                ' CLng of an empty value gives 0, which drops through to the next probe. For
                ' example, if the delivery note link is 0 and the order link is 17, then Source_ID
                ' = 17, DocumentCode = "Order", and the later probes are skipped.
                Source_ID = CLng(Properties("SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID").Value)
                If Source_ID Then
                    DocumentCode = "DeliveryNote"
                Else
                    Source_ID = CLng(Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").Value)
                    If Source_ID Then
                        DocumentCode = "Order"
                    Else
                        Source_ID = CLng(Properties("SalesDocumentItem_SourceAbo_SalesDocumentItem_ID").Value)
                        If Source_ID Then
                            DocumentCode = "Abo"
                        Else
                            Source_ID = CLng(Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").Value)
                            If Source_ID Then
                                DocumentCode = "Offer"
                            Else
                                Source_ID = CLng(Properties("SalesDocumentItem_SourceRental_SalesDocumentItem_ID").Value)
                                If Source_ID Then
                                    DocumentCode = "Rental"
                                End If
                            End If
                        End If
                    End If
                End If

                ' The warehouse is mandatory exactly when the line requires delivery. For new
                ' lines this is set later, in OnPropertyChanged, when RequiresDelivery changes.
                Properties("SalesDocumentItem_Warehouse_ID").RequiresValue = CBool(Properties("SalesDocumentItem_RequiresDelivery").Value)

            End If

            ' Runs after the loaded values are in place, so that the warehouse read-only state
            ' reflects RequiresDelivery.
            SetReadOnly()

            Menus.Add("SaveAndNew", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")

        End Sub

        ''' <summary>
        ''' Adds a toolbar button that matches the SaveAndNew menu entry registered in OnCreate.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            Call MyBase.OnFillToolBar()
            Call AddSaveNewButtonToToolbar()
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

            MyBase.OnControlEvent(sender, e)

            ' Only click events on the price button are handled. Its enabled state is maintained
            ' by OnPropertyChanged and OnLayout.
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonBasePrize"
                        SetPrizeAndDiscount(True)
                End Select
            End If

        End Sub

        ''' <summary>
        ''' Runs after the base handler for each changed property and switches on the property name.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)

            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name

                ' A manual edit of price or discount marks the line as explicitly priced. The
                ' inCallSettingPriceAndDiscount flag suppresses this while SetPrizeAndDiscount
                ' writes these values itself, so an automatic recalculation does not flip the
                ' flag.
                Case "SalesDocumentItem_DiscountPercent", "SalesDocumentItem_Prize"

                    If Not inCallSettingPriceAndDiscount Then
                        Properties("SalesDocumentItem_ExplicitPrizing").Value = True
                    End If

                ' The price button follows the explicit-pricing flag. It is enabled while the flag
                ' is True and disabled when it is cleared. The host and the button may be absent,
                ' for example when no form is shown.
                Case "SalesDocumentItem_ExplicitPrizing"

                    If Host IsNot Nothing Then
                        Dim BTNPrize As OblaTec.BW2Browser.Forms.Control = Host.Control("ButtonBasePrize")
                        If BTNPrize IsNot Nothing Then
                            BTNPrize.Enabled = CBool(sender.Value)
                        End If
                    End If

                ' When delivery is turned off, the warehouse is cleared, locked and made optional.
                ' When delivery is turned on, the warehouse becomes editable and required, and a
                ' default is filled in only if one unambiguous choice exists.
                Case "SalesDocumentItem_RequiresDelivery"

                    ' Clear and readonly Warehouse property if RequiresDelivery = False
                    If Not CBool(Properties("SalesDocumentItem_RequiresDelivery").Value) Then
                        Properties("SalesDocumentItem_Warehouse_ID").ManagedValue = Nothing
                        Properties("SalesDocumentItem_Warehouse_ID").ReadOnly = True
                        Properties("SalesDocumentItem_Warehouse_ID").RequiresValue = False

                    Else
                        Properties("SalesDocumentItem_Warehouse_ID").ReadOnly = False
                        Properties("SalesDocumentItem_Warehouse_ID").RequiresValue = True

                        Dim Found As Integer = 0
                        Dim DefaultWarehouseID As Long
                        ' For a support request delivery note, the parent document's own warehouse
                        ' is the default.
                        If Parent IsNot Nothing AndAlso Parent.BusinessObject.ID = Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Id Then
                            DefaultWarehouseID = CLng(Parent.Properties("SalesDocument_Warehouse_ID").Value)
                        End If

                        If DefaultWarehouseID = 0 Then

                            ' Otherwise the cached warehouses offered by the warehouse property's
                            ' browse list are scanned, and those whose company site equals the
                            ' document's company site are counted.
                            For Each WarehouseID As Long In Portal.Cache.GetCachedIDs(Properties("SalesDocumentItem_Warehouse_ID").BrowseGUID)

                                Dim WarehouseCompanySiteID As Long = Portal.Cache.GetItemID(WarehouseID, "[{Warehouse_CompanySite_ID}]")

                                If WarehouseCompanySiteID = CLng(Parent.Properties("SalesDocument_CompanySite_ID").Value) Then
                                    DefaultWarehouseID = WarehouseID

                                    Found += 1
                                    ' Only uniqueness matters, so the scan stops at the second
                                    ' match. With two warehouses on the same site, Found = 2 and
                                    ' nothing is preselected.
                                    If Found > 1 Then
                                        Exit For
                                    End If
                                End If
                            Next

                        Else
                            ' A warehouse taken from the parent counts as the single match.
                            Found = 1
                        End If

                        ' The warehouse is written only when exactly one candidate was found. Zero
                        ' or several matches leave the field empty for the user.
                        If Found = 1 Then
                            Properties("SalesDocumentItem_Warehouse_ID").Value = DefaultWarehouseID
                        End If
                    End If

                ' Any change to an input of the availability calculation refreshes the stock
                ' warning on the form.
                Case "SalesDocumentItem_Quantity", "SalesDocumentItem_TargetDeliveryDate", "SalesDocumentItem_Warehouse_ID",
                     "SalesDocumentItem_ProductVariant_ID"

                    CheckAvailableOnStock()

            End Select

        End Sub

        ''' <summary>
        ''' Stops a change of product or variant once the line has been invoiced or delivered, or
        ''' was created from an order or rental line. The cancel flag is set before throwing. The
        ''' message depends on whether the parent is a delivery note.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)

            MyBase.OnPropertyValidate(sender, NewValue, cancel)

            If Not cancel Then
                If sender.Name = "SalesDocumentItem_Product_ID" OrElse sender.Name = "SalesDocumentItem_ProductVariant_ID" Then
                    If Properties("SalesDocumentItem_Invoiced_Quantity").ValueAsDecimal > 0 _
                        OrElse Properties("SalesDocumentItem_Delivered_Quantity").ValueAsDecimal > 0 _
                        OrElse Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").ValueAsInt64 <> 0 _
                        OrElse Properties("SalesDocumentItem_SourceRental_SalesDocumentItem_ID").ValueAsInt64 <> 0 Then
                        cancel = True
                        If TypeOf Me.Parent Is DeliveryNote Then
                            Throw New BW2CancelledException("DeliveryNoteWithDependenciesRestrictions", Nothing)
                        Else
                            Throw New BW2CancelledException("SalesOrderWithDependenciesRestrictions", Nothing)
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' The checks run in order and the first failure stops the save. Checks placed before
        ''' MyBase.OnBeforeSave guard the input. The discount-line tax check and the later checks
        ''' run after the base logic, and only while Cancel is still False.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)

            If Not Cancel Then
                ' Applies to new and saved lines alike. A line may not be saved with a tax code
                ' that the cache reports as inactive.
                Dim TaxcodeID As Int64 = CLng(Properties("SalesDocumentItem_Taxcode_ID").Value)
                If TaxcodeID Then
                    If Not Portal.Cache.GetItemBoolean(TaxcodeID, "[{Taxcode_Active}]") Then
                        Throw New BW2CancelledException("ProductPositionInactiveTaxcode", Nothing)
                    End If
                End If
            End If

            ' For a saved delivery note line, changing amount, tax, tax code or financial account
            ' is refused when two conditions hold: the restriction setting is on, and an order or
            ' offer link holds a value.
            If Not Cancel AndAlso ID Then
                If TypeOf Me.Parent Is DeliveryNote Then
                    If Properties("SalesDocumentItem_Amount").HasChanged _
                        OrElse Properties("SalesDocumentItem_AmountTax").HasChanged _
                        OrElse Properties("SalesDocumentItem_Taxcode_ID").HasChanged _
                        OrElse Properties("SalesDocumentItem_FinancialAccount_ID").HasChanged Then

                        If Business.Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then

                            If Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").Value IsNot Nothing OrElse
                               Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").Value IsNot Nothing Then
                                Throw New BW2CancelledException("DeliveryNoteWithDependenciesRestrictions", Nothing)
                            End If
                        End If
                    End If
                End If
            End If

            ' Quantity rules apply only when the quantity changed on a saved line. Delivery note
            ' and invoice lines freeze their quantity once anything is delivered.
            If Not Cancel AndAlso ID Then
                If Properties("SalesDocumentItem_Quantity").HasChanged Then
                    If TypeOf Me.Parent Is DeliveryNote OrElse TypeOf Me.Parent Is Invoice Then
                        If Properties("SalesDocumentItem_Delivered_Quantity").ValueAsDecimal > 0 Then
                            Cancel = True
                            Throw New BW2CancelledException("AlreadyDelivered", Nothing)
                        End If
                    End If
                    ' On orders and offers the quantity may not drop below what was already
                    ' delivered or invoiced. For example, if 3 units are delivered and the new
                    ' quantity is 2, the save fails with minQuantity = 3.
                    If TypeOf Me.Parent Is Order OrElse TypeOf Me.Parent Is Offer Then
                        If Properties("SalesDocumentItem_Quantity").ValueAsDecimal < Properties("SalesDocumentItem_Delivered_Quantity").ValueAsDecimal Then
                            Dim ex As New LocalizableException("OrderQuantityAlreadyDelivered", "Quantity can not be less than [{minQuantity}], since it have already been included in delivery note.")
                            ex.LocalizableMessage.SetDecimal("minQuantity", Properties("SalesDocumentItem_Delivered_Quantity").ValueAsDecimal)
                            Cancel = True
                            Throw ex
                        End If
                        If Properties("SalesDocumentItem_Quantity").ValueAsDecimal < Properties("SalesDocumentItem_Invoiced_Quantity").ValueAsDecimal Then
                            Dim ex As New LocalizableException("OrderQuantityAlreadyInvoiced", "Quantity can not be less than [{minQuantity}], since it have already been included in invoice.")
                            ex.LocalizableMessage.SetDecimal("minQuantity", Properties("SalesDocumentItem_Invoiced_Quantity").ValueAsDecimal)
                            Cancel = True
                            Throw ex
                        End If
                    End If
                    ' A delivery note line created from an order or offer may grow only by the
                    ' remaining open quantity of its source line. The order link takes precedence
                    ' over the offer link.
                    If TypeOf Me.Parent Is DeliveryNote Then
                        If Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").ValueAsInt64 <> 0 _
                            OrElse Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").ValueAsInt64 <> 0 Then

                            Dim SourceItemID As Int64 = Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").ValueAsInt64
                            If SourceItemID = 0 Then
                                SourceItemID = Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").ValueAsInt64
                            End If

                            Dim RestQuantity As Decimal = CDec(Portal.GetSQLValue("SELECT SalesDocumentItem_Quantity - SalesDocumentItem_Delivered_Quantity " &
                                                "FROM terpSalesDocumentsItems " &
                                                "WHERE SalesDocumentItem_ID = " & SourceItemID))

                            ' Only the increase over the stored quantity is compared with the
                            ' rest. For example, with rest 4, original 4 and new 9, the increase 5
                            ' exceeds 4, and the error reports maxQuantity = 4 + 4 = 8.
                            If RestQuantity < Properties("SalesDocumentItem_Quantity").ValueAsDecimal - CDec(Properties("SalesDocumentItem_Quantity").OriginalValue) Then
                                Dim ex As New LocalizableException("DeliveryNoteQuantityAlreadyDelivered", "Quantity can not be greater than [{maxQuantity}], since it have been created from order.")
                                ex.LocalizableMessage.SetDecimal("maxQuantity", CDec(Properties("SalesDocumentItem_Quantity").OriginalValue) + RestQuantity)
                                Cancel = True
                                Throw ex
                            End If
                        End If
                    End If
                End If
            End If

            MyBase.OnBeforeSave(Cancel)

            ' The discount-line tax check runs only when the document reference holds a real id
            ' and not a ResolveID object.
            If Not Cancel Then
                Dim DocumentProperty As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
                Dim DocumentID As Long
                DocumentProperty = Properties("SalesDocumentItem_SalesDocument_ID")
                If TypeOf DocumentProperty.Value IsNot ResolveID Then
                    DocumentID = DocumentProperty.ValueAsInt64
                    If DocumentID Then
                        Dim ParentProperty As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
                        Dim ParentID As Long
                        'Checks if Parent_ID has been set at all
                        ParentProperty = Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID")
                        If TypeOf ParentProperty.Value IsNot ResolveID Then
                            ParentID = ParentProperty.ValueAsInt64
                        End If

                        ' The node number prefix starts from the parent line's node number
                        ' followed by ".X.". Without a parent line it is just ".X.".
                        Dim sqlstatement As String = Nothing
                        Dim TC_NodeNumberPrefix As String = String.Empty
                        If ParentID Then
                            TC_NodeNumberPrefix = CStr(Portal.GetSQLValue("SELECT SalesDocumentItem_NodeNumber" &
                                    " FROM terpSalesDocumentsItems" &
                                    " WHERE SalesDocumentItem_ID = " & ParentID))
                        End If
                        TC_NodeNumberPrefix &= ".X."

                        ' Counts lines in the same document whose tax code differs from this
                        ' line's tax code. Only lines that fall into one of the groups appended
                        ' below are counted.
                        sqlstatement = "SELECT COUNT(1) FROM terpSalesDocumentsItems"
                        sqlstatement &= " JOIN terpSalesDocumentsItems2 ON SalesDocumentItem_ID = SalesDocumentItem2_ID"
                        sqlstatement &= " WHERE SalesDocumentItem_SalesDocument_ID = " & DocumentID
                        sqlstatement &= " AND SalesDocumentItem_Taxcode_ID <> " & CLng(Properties("SalesDocumentItem_TaxCode_ID").Value)

                        sqlstatement &= " AND ("

                        ' BONs ohne Produktgruppe müssen immer gleichen Steuersatz haben. BONs mit Produktgruppe (offensichtlich Freierfassungs-BONs) werden erst nach dem Unterschied eingegrenzt
                        sqlstatement &= " (SalesDocumentItem_BOID = " & Business.Constants.Sales.Objects.DocumentDiscountLine.Id &
                            " AND (SalesDocumentItem2_Item01_Item_ID IS NULL OR SalesDocumentItem2_Item01_Item_ID = 0))"

                        sqlstatement &= " OR "

                        ' BONs mit Produktgruppe (offensichtlich Freierfassungs-BONs) müssen gleichen Steuersatz haben, sofern diese Produktgruppe nicht auch einem gleichen Produkt entspricht
                        sqlstatement &= " (SalesDocumentItem_BOID = " & Business.Constants.Sales.Objects.DocumentDiscountLine.Id &
                            " AND EXISTS (SELECT 1 FROM terpProducts" &
                            " WHERE Product_Group_Dimension_ID = SalesDocumentItem2_Item01_Item_ID" &
                            " AND SalesDocumentItem_Product_ID = Product_ID))"

                        ' Each pass removes two characters and adds a subtotal discount pattern
                        ' for one level of ancestry. For parent node "1.2" the prefix is "1.2.X.",
                        ' which yields '1.2._' and then '1._'. The loop stops at length 2. Without
                        ' a parent line, ".X." has length 3 and no subtotal clause is added.
                        Dim AddOR As Boolean = False
                        While TC_NodeNumberPrefix.Length > 3
                            TC_NodeNumberPrefix = TC_NodeNumberPrefix.Substring(0, TC_NodeNumberPrefix.Length - 2)

                            If Not AddOR Then
                                sqlstatement &= " OR "
                                sqlstatement &= " (SalesDocumentItem_BOID = " & Business.Constants.Sales.Objects.SubtotalDiscountLine.Id & " AND ("
                            Else
                                sqlstatement &= " OR "
                            End If

                            ' Single quotes are doubled for the SQL literal. The trailing "_"
                            ' matches exactly one character after the prefix.
                            sqlstatement &= "SalesDocumentItem_NodeNumber LIKE '" & TC_NodeNumberPrefix.Replace("'", "''") & "_'"

                            AddOR = True

                        End While
                        ' The subtotal group is closed only if the loop opened it.
                        If AddOR Then
                            sqlstatement &= " ))"
                        End If

                        sqlstatement &= " )"

                        ' Any conflicting discount line rejects the save.
                        If CInt(Portal.GetSQLValue(sqlstatement)) > 0 Then
                            Throw New BW2CancelledException("BadDiscountLineTaxCode", Nothing)
                        End If
                    End If
                End If
            End If

            ' A change to price or discount on a saved order, offer or delivery note line that has
            ' deliveries, invoices or source links must be approved. That approval comes from
            ' IsPriceChangeInDeliveredOrInvoicedItemAllowed.
            If Not Cancel AndAlso ID Then
                If TypeOf Me.Parent Is Order OrElse TypeOf Me.Parent Is Offer OrElse TypeOf Me.Parent Is DeliveryNote Then
                    If Properties("SalesDocumentItem_Prize").HasChanged _
                        OrElse Properties("SalesDocumentItem_DiscountPercent").HasChanged Then
                        If Properties("SalesDocumentItem_Delivered_Quantity").ValueAsDecimal > 0 _
                            OrElse Properties("SalesDocumentItem_Invoiced_Quantity").ValueAsDecimal > 0 _
                            OrElse Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").ValueAsInt64 <> 0 _
                            OrElse Properties("SalesDocumentItem_SourceOffer_SalesDocumentItem_ID").ValueAsInt64 <> 0 _
                            OrElse Properties("SalesDocumentItem_SourceRental_SalesDocumentItem_ID").ValueAsInt64 <> 0 Then

                            If Not IsPriceChangeInDeliveredOrInvoicedItemAllowed() Then

                                Cancel = True
                                ' A refused change always cancels the save. The exception is
                                ' thrown only when running non-interactively or when the
                                ' restriction setting is on. When the user declines the dialog,
                                ' the save is cancelled without an error.
                                If Not Application.Interactive OrElse Business.Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then
                                    If TypeOf Me.Parent Is DeliveryNote Then
                                        Throw New BW2CancelledException("DeliveryNoteWithDependenciesRestrictions", Nothing)
                                    Else
                                        Throw New BW2CancelledException("SalesOrderWithDependenciesRestrictions", Nothing)
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            ' A newly chosen or changed warehouse must belong to the document's company site. An
            ' empty warehouse (0) is not checked.
            If Not Cancel Then

                Dim warehouseProp As BusinessProperty = Properties("SalesDocumentItem_Warehouse_ID")

                If warehouseProp.HasChanged Then

                    Dim warehouseId As Long = warehouseProp.ValueAsInt64

                    If warehouseId Then

                        Dim warehouseSiteId As Long = Portal.Cache.GetItemID(warehouseId, "[{Warehouse_CompanySite_ID}]")

                        If Parent.Properties("SalesDocument_CompanySite_ID").ValueAsInt64 <> warehouseSiteId Then

                            Cancel = True
                            Throw New BW2CancelledException("SalesDocumentItemWarehouseWrongCompanySite", Nothing)

                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' With the restriction setting on, this returns False without asking. Otherwise it shows
        ''' an OK/Cancel question that defaults to Cancel and returns True only for OK. Subclasses
        ''' can replace this decision.
        ''' </summary>
        Protected Overridable Function IsPriceChangeInDeliveredOrInvoicedItemAllowed() As Boolean

            Dim Dialogue As IInteractive
            Dim Result As Boolean

            If Business.Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then
                Result = False
            Else

                Dialogue = ContainerFactory.GetItem(Of IInteractive)(Nothing)

                Dialogue.Init(Me)

                Result = Dialogue.Ask(New AskInformationInfo(Of OkCancelResult)() With {.Message = "RelatedItemPriceChangeQuestion",
                                                                                         .Title = "Prime",
                                                                                         .IsExclamation = True,
                                                                                         .Default = OkCancelResult.Cancel
                                                                                         }) = OkCancelResult.Ok

            End If

            Return Result

        End Function

        ''' <summary>
        ''' Called once per deleted line and fills the shared DeleteInfo. It first checks the delete
        ''' rules, then registers named result sets whose names carry the item id so that several
        ''' lines in one delete keep their values apart. It then adds conditional SQL that reopens
        ''' the source, refreshes the document amounts, and finally invokes the base class handler.
        ''' </summary>
        Public Shared Shadows Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)

            AssertDeleteAllowed(ItemID, DeleteInfo)

            ' The source is the first non-null of the delivery note, order and rental links. The
            ' row is returned only if one of them exists, which leaves the result set empty
            ' otherwise.
            DeleteInfo.AddSelect("sourceid_" & ItemID, "SELECT COALESCE(SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID,SalesDocumentItem_SourceOrder_SalesDocumentItem_ID,SalesDocumentItem_SourceRental_SalesDocumentItem_ID) AS Source_ID" &
                                 " FROM terpSalesDocumentsItems" &
                                 " WHERE SalesDocumentItem_ID=" & ItemID &
                                 " AND COALESCE(SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID,SalesDocumentItem_SourceOrder_SalesDocumentItem_ID,SalesDocumentItem_SourceRental_SalesDocumentItem_ID) IS NOT NULL")

            ' Looks up the document of that source line. Failures are ignored, since there may be
            ' no source at all.
            DeleteInfo.AddSelectIgnoreException("sourcedocid_" & ItemID, "SELECT SalesDocumentItem_SalesDocument_ID AS SalesDocument_ID" &
                                 " FROM terpSalesDocumentsItems" &
                                 " WHERE SalesDocumentItem_ID=[{ResultSet.sourceid_" & ItemID & ".Source_ID}]")

            'variable to reference the current sales document id
            DeleteInfo.AddSelect("docid_" & ItemID, "SELECT SalesDocumentItem_SalesDocument_ID" &
                                 " FROM terpSalesDocumentsItems" &
                                 " WHERE SalesDocumentItem_ID=" & ItemID)

            'If SourceIDs have been found
            DeleteInfo.AdditionalDBScript.AddIf(DBCondition.NonEmpty, "sourceid_" & ItemID)
            'ignore the completed flag of the source
            DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpSalesDocumentsItems SET SalesDocumentItem_Completed=0" &
                                 " WHERE SalesDocumentItem_ID=[{ResultSet.sourceid_" & ItemID & ".Source_ID}]")
            ' Posted while the script is inside the conditional block, so the update event
            ' concerns the source line only when one exists.
            BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.UpdateEvent, "[{ResultSet.sourceid_" & ItemID & ".Source_ID}]", "", Long.MaxValue, Long.MaxValue, "", "")

            'update documents for which items has been deleted
            DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpSalesDocuments" &
                                 " SET SalesDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.InProcess &
                                 ", SalesDocument_Edit_Status_Dimension_ID=" & SalesPurchaseBase.DocumentEditStatus.ID.Released &
                                 " WHERE SalesDocument_Status_Dimension_ID=" & DocumentBase.DocumentStatus.ID.Closed &
                                 " AND SalesDocument_ID=[{ResultSet.sourcedocid_" & ItemID & ".SalesDocument_ID}]")
            BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, ServerEventEnum.UpdateEvent, "[{ResultSet.sourcedocid_" & ItemID & ".SalesDocument_ID}]", "", Long.MaxValue, Long.MaxValue, "", "")

            DeleteInfo.AdditionalDBScript.AddEndIf()
            ' Placed after EndIf, so the deleted line's own document has its amounts refreshed
            ' whether or not a source exists.
            DocumentBase.RefreshAmounts(DeleteInfo.AdditionalDBScript, "Sales", "[{ResultSet.docid_" & ItemID & ".SalesDocumentItem_SalesDocument_ID}]")

            ReflectionInfo.InvokeBaseClass()

        End Sub

        ''' <summary>
        ''' Skipped for unchecked deletes and for items marked for forced deletion. Otherwise the
        ''' line is read together with its document, and the delete is refused in these cases: a
        ''' restricted delivery note line with an order or offer source, a delivered line on
        ''' anything but an invoice, or any invoiced line.
        ''' </summary>
        Private Shared Sub AssertDeleteAllowed(itemID As Int64, DeleteInfo As DeleteInfo)

            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.IsForceDelete(itemID) Then

                Dim sql As String = String.Format("SELECT SalesDocumentItem_Delivered_Quantity, SalesDocumentItem_Invoiced_Quantity
, SalesDocumentItem_SourceOrder_SalesDocumentItem_ID, SalesDocumentItem_SourceOffer_SalesDocumentItem_ID
, SalesDocument_ID, SalesDocument_BOID
FROM terpSalesDocumentsItems
JOIN terpSalesDocuments ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID
WHERE SalesDocumentItem_ID = {0}", itemID)
                Dim t As Table = Portal.CurrentInstance.GetTableNoCacheUpdate(sql)

                ' A missing row means the item or its document cannot be found, so the delete is
                ' refused rather than allowed unchecked.
                If t.RowCount = 0 Then
                    Throw New BW2CancelledException("Failed to check, if document can be deleted. At least one document should be selected", Nothing)
                End If

                If t.GetValueAsInt64(0, "SalesDocument_BOID") = Business.Constants.Sales.Objects.DeliveryNote.Id Then
                    If Business.Constants.Sales.Registry.DeliveryNoteWithDependenciesRestrictionsSetting.Value Then
                        If t.GetValueAsInt64(0, "SalesDocumentItem_SourceOrder_SalesDocumentItem_ID") <> 0 _
                                OrElse t.GetValueAsInt64(0, "SalesDocumentItem_SourceOffer_SalesDocumentItem_ID") <> 0 Then

                            Throw New BW2CancelledException("DeliveryNoteWithDependenciesRestrictions", Nothing)
                        End If
                    End If
                End If

                ' Invoices are exempt from the delivered rule. An invoice line with 5 delivered
                ' and 0 invoiced passes this step.
                If t.GetValueAsInt64(0, "SalesDocument_BOID") <> Business.Constants.Sales.Objects.Invoice.Id Then
                    If t.GetValueAsDecimal(0, "SalesDocumentItem_Delivered_Quantity") > 0 Then
                        Throw New BW2CancelledException("AlreadyDelivered", Nothing)
                    End If
                End If

                If t.GetValueAsDecimal(0, "SalesDocumentItem_Invoiced_Quantity") > 0 Then
                    Throw New BW2CancelledException("AlreadyInvoiced", Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Layout adjustments depend on the parent business object, which is identified by GUID.
        ''' Any exception is logged instead of raised, so a layout problem does not block opening
        ''' the form.
        ''' </summary>
        Protected Overrides Sub OnLayout()

            MyBase.OnLayout()

            Try

                Dim ButtonBasePrize As OblaTec.BW2Browser.Forms.Control

                If Parent.BusinessObject.GUID = "4bf5a123-8cee-46fa-b135-6c2ea558c3fc" Then
                    Host.Container("ContainerWarehouse").Visible = True
                Else
                    Host.Container("ContainerWarehouse").Visible = False
                End If

                ButtonBasePrize = Host.Control("ButtonBasePrize")
                If ButtonBasePrize IsNot Nothing Then
                    ' The price button is enabled when pricing is explicit, or when the freshly
                    ' calculated price or discount differs from the stored one. For example, a
                    ' calculated price of 10.00 against a stored 9.50 enables the button.
                    If CBool(Properties("SalesDocumentItem_ExplicitPrizing").Value) Then
                        ButtonBasePrize.Enabled = True
                    Else
                        Dim price As PriceCalculator.PriceAndDiscount = CalculatePriceAndDiscount()
                        ButtonBasePrize.Enabled = price.Price <> CDec(Properties("SalesDocumentItem_Prize").Value) OrElse price.DiscountPercent <> CDec(Properties("SalesDocumentItem_DiscountPercent").Value)
                    End If
                End If

                Dim InputIsOption As OblaTec.BW2Browser.Forms.Control
                InputIsOption = Host.Control("InputIsOption")
                If InputIsOption IsNot Nothing Then
                    InputIsOption.Visible = Parent IsNot Nothing AndAlso Parent.BusinessObject.GUID = "eb55afa4-b8e9-4e7f-904a-01f8ed52baed"
                End If

                ' The stock warning is refreshed only for editable lines.
                If Not Me.ReadOnly Then
                    CheckAvailableOnStock()
                End If

                Select Case Parent.GUID
                    Case "31ee4e49-806c-4eb7-b9c5-cfb63bb94549"
                        ' For this parent, the target delivery date is editable only when the line
                        ' came from a delivery note or an order.
                        Properties("SalesDocumentItem_TargetDeliveryDate").FindControl.Enabled = Properties("SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID").Value IsNot Nothing OrElse
                                                                                                 Properties("SalesDocumentItem_SourceOrder_SalesDocumentItem_ID").Value IsNot Nothing
                    Case "b6d71dec-46be-475b-856a-925eb86de87a"
                        ' For this parent, the date is locked whenever the registry entry is True.
                        Properties("SalesDocumentItem_TargetDeliveryDate").FindControl.Enabled = Not CBool(Portal.RegistryEntry("4879dbe9-321b-46f7-9164-bd7ef86eca58"))
                End Select

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub

        ''' <summary>
        ''' Runs after the base logic, so the warehouse lock always follows RequiresDelivery,
        ''' whatever the base class decided.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()

            MyBase.SetReadOnly()

            Properties("SalesDocumentItem_Warehouse_ID").ReadOnly = Not CBool(Properties("SalesDocumentItem_RequiresDelivery").Value)

        End Sub

#End Region

#Region " private methods "

        ''' <summary>
        ''' Maintains a single "NotEnoughItemsOnStock" history entry on the form. It runs only
        ''' interactively with a host. All inputs must be present and the quantity positive,
        ''' otherwise any old warning is removed.
        ''' </summary>
        Private Sub CheckAvailableOnStock()

            If Not Application.Interactive Then Return
            If Host Is Nothing Then Return

            Dim productVariantId As Long = CLng(Properties("SalesDocumentItem_ProductVariant_ID").Value)
            Dim warehouseId As Long = CLng(Properties("SalesDocumentItem_Warehouse_ID").Value)
            Dim targetDate As DateTime = CDate(Properties("SalesDocumentItem_TargetDeliveryDate").Value)
            ' An empty target date converts to the default DateTime. In that case the document
            ' date is used instead.
            If targetDate = Nothing AndAlso Parent IsNot Nothing Then
                targetDate = CDate(Parent.Properties("SalesDocument_Date").Value)
            End If
            Dim quantity As Decimal = CDec(Properties("SalesDocumentItem_Quantity").Value)

            If productVariantId <> 0 AndAlso warehouseId <> 0 AndAlso targetDate > Nothing AndAlso quantity > 0 Then

                ' Availability is calculated from today up to the target date for this variant,
                ' warehouse and quantity. This line's ID is passed along.
                Dim amounts As Warehouse.Disposition.ProductAmounts = Warehouse.Disposition.CalculateAmounts(Now.Date, targetDate.Date, productVariantId, warehouseId, ID, quantity)

                ' The warning cases are checked in order. If the quantity exceeds the forecast,
                ' for example 10 wanted against 6 forecast, the message names the earliest date
                ' when some amount becomes available. Otherwise a negative availability on some
                ' date gives a warning with that amount. If neither applies, the entry is cleared.
                If quantity > amounts.ForecastedQuantity Then
                    Dim message As String = Portal.Translation.GetFieldCurrentCaption("NotEnoughItemsOnStock", String.Empty)
                    If amounts.EarliestAvailableAmount > 0 Then
                        message &= " " & String.Format(Portal.Translation.GetFieldCurrentCaption("NotEnoughItemsOnStockEarliestOn", String.Empty), amounts.EarliestAvailableAmount.ToString("0.##"), amounts.EarliestAvailableDate.ToShortDateString)
                    End If

                    ' The same key is used in both warning branches, so a new warning takes the
                    ' place of the previous one.
                    Host.AddHistoryEntry("NotEnoughItemsOnStock", message, "eventlogwarn", 0L, "", False, 0, 0L)
                ElseIf amounts.NegativeAvailableAmount < 0 Then
                    Dim message As String = String.Format(Portal.Translation.GetFieldCurrentCaption("NotEnoughItemsOnStockNegativeOn", String.Empty), Math.Abs(amounts.NegativeAvailableAmount).ToString("0.##"), amounts.NegativeAvailableDate.ToShortDateString)
                    Host.AddHistoryEntry("NotEnoughItemsOnStock", message, "eventlogwarn", 0L, "", False, 0, 0L)
                Else
                    If Host.HasHistoryEntry("NotEnoughItemsOnStock") Then
                        Host.RemoveHistoryEntry("NotEnoughItemsOnStock")
                    End If
                End If
            Else
                If Host.HasHistoryEntry("NotEnoughItemsOnStock") Then
                    Host.RemoveHistoryEntry("NotEnoughItemsOnStock")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Opens the disposition dialog for the line's variant. For an editable line it also
        ''' prefills target date, quantity and warehouse, and excludes this line's id. For a
        ''' read-only line only the variant is passed.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Overridable Sub OpenDispositionView()
            Dim productVariantId As Long = CLng(Properties("SalesDocumentItem_ProductVariant_ID").Value)
            Dim targetDate As DateTime = CDate(Properties("SalesDocumentItem_TargetDeliveryDate").Value)

            ' Falls back to the document date only if the parent has that property.
            If targetDate = Nothing AndAlso Parent IsNot Nothing AndAlso Parent.Properties.Exists("SalesDocument_Date") Then
                targetDate = CDate(Parent.Properties("SalesDocument_Date").Value)
            End If

            If productVariantId <> 0 Then
                Dim disposition As Warehouse.Disposition = DirectCast(CreateItem("bb705d84-fa55-4c92-bc85-ab4d05c836d3", False), Warehouse.Disposition)
                disposition.Properties("Runtime_ProductVariant_ID").Value = productVariantId
                disposition.Properties("Runtime_ProductVariant_ID").ReadOnly = True

                If Not Me.ReadOnly Then
                    If targetDate > Nothing Then
                        disposition.Properties("Runtime_TargetDate").Value = targetDate
                    End If

                    disposition.Properties("Runtime_TargertQuantity").Value = CDec(Properties("SalesDocumentItem_Quantity").Value)
                    disposition.Properties("Runtime_Warehouse_ID").Value = CLng(Properties("SalesDocumentItem_Warehouse_ID").Value)
                    disposition.Properties("Runtime_Exclude_SalesDocumentItem_ID").Value = ID
                End If

                disposition.ShowDialog()
            End If

        End Sub

        ''' <summary>
        ''' A shared action over the selected lines. The user picks a maintenance object, and unless
        ''' the browse is cancelled the existing maintenance relations of all selected lines are
        ''' deleted. New relations to the chosen object are then created, so relinking replaces the
        ''' old links. If no object is chosen but the browse is not cancelled, the lines are just
        ''' unlinked.
        ''' </summary>
        <CallableAction(CallableActionMode.None Or CallableActionMode.SharedAction)>
        Public Shared Sub LinkToMaintenanceAndRepair(ByVal aci As ActionCallerInfo)
            Dim p As Portal = aci.GetCallingBusinessItem(False).Portal
            Dim mbb As MessageBoxButton
            Dim maintenanceObjectId As Long = p.Application.StartItem.Browse(Nortavex.Business.Constants.CustomerServices.Objects.MaintenanceObject.Guid, , , , mbb)

            If mbb <> MessageBoxButton.Cancel Then
                Dim SQLStatement As String = $"SELECT MaintenanceObjectSalesItem_ID
FROM terpMaintenanceObjectsSalesItems
WHERE MaintenanceObjectSalesItem_SalesDocumentItem_ID IN ({String.Join(", ", aci.RelatedItemIDRange)})
AND MaintenanceObjectSalesItem_BOID = {Nortavex.Business.Constants.CustomerServices.Objects.MaintenanceObjectSalesItemRelation.Id}"
                ' The list is materialised so that Any and the loop work on a single query result.
                Dim itemIdsToDelete As IEnumerable(Of Nortavex.ObjectModel.ItemUniqueId) = p.GetTable(SQLStatement).GetTableRows().Select(Function(r) New ItemUniqueId(Convert.ToInt64(r("MaintenanceObjectSalesItem_ID")), Nortavex.Business.Constants.CustomerServices.Objects.MaintenanceObjectSalesItemRelation.Id)).ToList()

                Dim deleteInfo As DeleteInfo = Nothing
                If itemIdsToDelete.Any() Then

                    deleteInfo = p.CreateDeleteInfo()

                    For Each ni In itemIdsToDelete
                        deleteInfo.DeleteItem(ni.Id, ni.Boid)
                    Next
                End If

                ' The deletes and inserts go into one script, which begins a transaction and
                ' commits all transactions when executed. Either every change is applied or none
                ' is.
                Using dbs As DBScript = p.CreateDBScript()
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()

                    If deleteInfo IsNot Nothing Then
                        p.PerformDeleteInfo(deleteInfo, dbs)
                    End If

                    ' A zero id means no object was chosen, so only the deletions run.
                    If maintenanceObjectId Then
                        For Each smoi In aci.RelatedItemIDRange
                            Dim u = p.CreateItem(Nortavex.Business.Constants.CustomerServices.Objects.MaintenanceObjectSalesItemRelation.Guid)
                            u.Properties(Nortavex.Business.Constants.CustomerServices.Fields.MaintenanceObjectSalesItem.MaintenanceObject_ID).Value = maintenanceObjectId
                            u.Properties(Nortavex.Business.Constants.CustomerServices.Fields.MaintenanceObjectSalesItem.SalesDocumentItem_ID).Value = smoi
                            u.SaveAndCloseToDBScript(dbs)
                        Next
                    End If

                    dbs.Execute()
                End Using
            End If
        End Sub

#End Region

#End Region

    End Class

End Namespace

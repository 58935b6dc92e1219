' Defines two business objects that link product variants to accounts: purchase (supplier) links
' and sales (customer) links. Both share the terpProductsVariantsAccounts table and are told apart
' by ProductVariantAccount_BOID, which is looked up from each class's GUID constant. Purchase
' links pick their unit from the parent and make the first supplier of a variant the main
' supplier. They refuse a duplicate account per variant and move the main flag on save. They also
' block interactive deletion of a main supplier while other suppliers remain. Sales links only
' pick their unit and refuse duplicates. A shared helper adds read-only display IDs for both.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Infos

Namespace Products

    ''' <summary>
    ''' Product Variant Account - Purchase
    ''' Business Object GUID: 7c5b1469-dffa-403d-8ef6-a6b96958d963
    ''' </summary>
    Public Class ProductVariantAccountPurchase
        Inherits BusinessSuiteBase

#Region "variables"

        ''' <summary>
        ''' Business Object GUID: 7c5b1469-dffa-403d-8ef6-a6b96958d963
        ''' </summary>
        Public Const BusinessObjectGuid As String = "7c5b1469-dffa-403d-8ef6-a6b96958d963"

#End Region

#Region "events"

        ''' <summary>
        ''' The defaults apply only to new items (ID 0). The read-only lock and the display
        ''' properties apply to every item.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            If ID = 0 Then
                If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("Product_Purchase_Unit_ID") Then
                    Me.Properties("ProductVariantAccount_Unit_ID").Value = Me.Parent.Properties("Product_Purchase_Unit_ID").Value
                End If
                ' If the variant has no purchase rows yet, this one becomes its main supplier.
                If Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("ProductVariant_ID") Then
                    Dim _ProductVariantID As Int64 = Me.Parent.Properties("ProductVariant_ID").Value

                    'check if there are existing purchase object
                    Dim query As String = "SELECT ProductVariantAccount_ID FROM terpProductsVariantsAccounts WHERE"
                    query &= " ProductVariantAccount_ProductVariant_ID = " & _ProductVariantID
                    query &= " AND ProductVariantAccount_BOID = " & Portal.GetItemIDbyGUID(ProductVariantAccountPurchase.BusinessObjectGuid)

                    Dim t As Table = Portal.GetTableNoCacheUpdate(query)
                    If t Is Nothing OrElse t.RowCount = 0 Then
                        Me.Properties("ProductVariantAccount_MainSupplier").Value = True
                    End If
                End If
            End If
            ' Once the main supplier flag is true, it cannot be edited. The flag leaves this row
            ' only when another row becomes main and OnSaveInternal clears the others.
            Me.Properties("ProductVariantAccount_MainSupplier").ReadOnly = Me.Properties("ProductVariantAccount_MainSupplier").Value
            ProductVariantAccountHelper.AddProductDisplayProperties(Me)
        End Sub

        ''' <summary>
        ''' The check is skipped while either ID is still an unresolved ResolveID. It looks for
        ''' another purchase row of the same variant with the same account and excludes this item by
        ''' ID; a new item has ID 0. Any match stops the save with a supplier exception.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            If Not TypeOf (Properties("ProductVariantAccount_ProductVariant_ID").Value) Is ResolveID AndAlso
                Not TypeOf (Properties("ProductVariantAccount_Account_ID").Value) Is ResolveID Then

                Dim ProductVariantAccountAccountID As Int64 = Me.Properties("ProductVariantAccount_Account_ID").Value
                Dim ProductVariantID As Int64 = Me.Properties("ProductVariantAccount_ProductVariant_ID").Value
                Dim t As Table = Portal.GetTableNoCacheUpdate("SELECT ProductVariantAccount_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_Account_ID = " & ProductVariantAccountAccountID.ToString & " AND ProductVariantAccount_ProductVariant_ID = " & ProductVariantID.ToString & " AND ProductVariantAccount_BOID = " & Portal.GetItemIDbyGUID(ProductVariantAccountPurchase.BusinessObjectGuid) & " AND ProductVariantAccount_ID <> " & ID.ToString)
                If t IsNot Nothing AndAlso t.RowCount > 0 Then
                    Throw New ProductVariantAccountException("AccountIsAlreadySelectedAsSupplier", Target.Supplier)
                End If
            End If
        End Sub

        ''' <summary>
        ''' This runs only when the main flag has just changed to true. It collects every other
        ''' purchase row of the variant. For rows 12 and 15, it adds "UPDATE ... SET
        ''' ProductVariantAccount_MainSupplier = 0 WHERE ProductVariantAccount_ID IN (12,15)" to the
        ''' same DBScript, so the update runs with this save.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(dbs As BW2Browser.Database.DBScript, propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            If Not TypeOf (Properties("ProductVariantAccount_ProductVariant_ID").Value) Is ResolveID AndAlso Not TypeOf (Properties("ProductVariantAccount_Account_ID").Value) Is ResolveID AndAlso Properties("ProductVariantAccount_MainSupplier").HasChanged AndAlso Properties("ProductVariantAccount_MainSupplier").Value Then
                Dim ProductVariantID As Int64 = Me.Properties("ProductVariantAccount_ProductVariant_ID").Value
                Dim t As Table = Portal.GetTableNoCacheUpdate("SELECT ProductVariantAccount_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_ProductVariant_ID = " & ProductVariantID.ToString & " AND ProductVariantAccount_BOID = " & Portal.GetItemIDbyGUID(ProductVariantAccountPurchase.BusinessObjectGuid) & " AND ProductVariantAccount_ID <> " & ID.ToString)
                If t IsNot Nothing AndAlso t.RowCount > 0 Then
                    Dim SQL As String = "UPDATE terpProductsVariantsAccounts SET ProductVariantAccount_MainSupplier = 0 WHERE ProductVariantAccount_ID IN ("
                    For r As Integer = 0 To t.RowCount - 1
                        If r > 0 Then
                            SQL &= ","
                        End If
                        SQL &= CStr(CLng(t.GetValue(r, "ProductVariantAccount_ID")))
                    Next
                    SQL &= ")"
                    dbs.AddSQL(SQL)

                    ' An update server event is posted for each row whose flag was cleared. The
                    ' events go into the same DBScript and carry this item's BOID.
                    For r As Integer = 0 To t.RowCount - 1
                        Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, CStr(t.GetValue(r, "ProductVariantAccount_ID")), CStr(Properties("ProductVariantAccount_BOID").Value), Long.MaxValue, Long.MaxValue, "", "")
                    Next
                End If
            End If
        End Sub

#End Region

        ''' <summary>
        ''' The check is skipped for unchecked deletes, hard deletes, non-interactive applications
        ''' and force-deleted items. The inner select returns the variant only if the deleted row is
        ''' the main supplier; otherwise the outer query finds nothing. For example, a main supplier
        ''' with two other non-main supplier rows is refused. A main supplier that is the only row
        ''' can be deleted.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Int64, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso DeleteInfo.Portal.Application.Interactive Then
                If DeleteInfo.IsForceDelete(ItemID) Then
                    Return
                End If
                Dim query As String = "SELECT ProductVariantAccount_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_ProductVariant_ID = "
                query &= "(SELECT ProductVariantAccount_ProductVariant_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_ID = " & ItemID
                query &= " AND ProductVariantAccount_MainSupplier = 1) AND (ProductVariantAccount_ID <> " & ItemID
                query &= ") AND ProductVariantAccount_MainSupplier = 0"
                query &= " AND ProductVariantAccount_BOID = " & DeleteInfo.Portal.GetItemIDbyGUID(ProductVariantAccountPurchase.BusinessObjectGuid)

                Dim t As Table = DeleteInfo.Portal.GetTableNoCacheUpdate(query)
                If t IsNot Nothing AndAlso t.RowCount > 0 Then
                    ' The user is shown the message first. Then the cancel exception stops the
                    ' delete.
                    DeleteInfo.Portal.Application.StartItem.MsgBox("MainSupplierCannotBeDeleted", "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Throw New BusinessObjects.BW2CancelledException("Supplier for the product is a main supplier and cannot be deleted", Nothing)
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Product Variant Account - Sales
    ''' Business Object GUID: 363d3416-6840-4bf1-ad54-9a54e65b648a
    ''' </summary>
    Public Class ProductVariantAccountSales
        Inherits BusinessSuiteBase

#Region "variables"

        ''' <summary>
        ''' Business Object GUID: 363d3416-6840-4bf1-ad54-9a54e65b648a
        ''' </summary>
        Public Const BusinessObjectGuid As String = "363d3416-6840-4bf1-ad54-9a54e65b648a"

#End Region

#Region "events"
        ''' <summary>
        ''' Mirrors the purchase default, using the parent's sales unit. Sales links have no
        ''' main-supplier handling.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            If Me.ID = 0 AndAlso Me.Parent IsNot Nothing AndAlso Me.Parent.Properties.Exists("Product_Sales_Unit_ID") Then
                Me.Properties("ProductVariantAccount_Unit_ID").Value = Me.Parent.Properties("Product_Sales_Unit_ID").Value
            End If
            ProductVariantAccountHelper.AddProductDisplayProperties(Me)
        End Sub

        ''' <summary>
        ''' Same duplicate check as for purchase, using the sales BOID and the customer target.
        ''' There is no ResolveID guard before the IDs are read.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            Dim ProductVariantAccountAccountID As Int64 = Me.Properties("ProductVariantAccount_Account_ID").Value
            Dim ProductVariantID As Int64 = Me.Properties("ProductVariantAccount_ProductVariant_ID").Value
            Dim t As Table = Portal.GetTableNoCacheUpdate("SELECT ProductVariantAccount_ID FROM terpProductsVariantsAccounts WHERE ProductVariantAccount_Account_ID = " & ProductVariantAccountAccountID.ToString & " AND ProductVariantAccount_ProductVariant_ID = " & ProductVariantID.ToString & " AND ProductVariantAccount_BOID = " & Portal.GetItemIDbyGUID(ProductVariantAccountSales.BusinessObjectGuid) & " AND ProductVariantAccount_ID <> " & ID.ToString)
            If t IsNot Nothing AndAlso t.RowCount > 0 Then
                Throw New ProductVariantAccountException("AccountIsAlreadySelectedAsCustomer", Target.Customer)
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Both account classes call this helper from OnCreate to fill the read-only display fields.
    ''' </summary>
    Friend NotInheritable Class ProductVariantAccountHelper

        ''' <summary>
        ''' The two integer properties are added on each call and start at 0.
        ''' </summary>
        Public Shared Sub AddProductDisplayProperties(bi As BusinessSuiteBase)
            bi.Properties.Add("Display_Product_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Nothing, 0).ReadOnly = True
            bi.Properties.Add("Display_ProductVariant_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Nothing, 0).ReadOnly = True
            ' Without a parent, both display IDs stay at 0.
            If bi.Parent Is Nothing Then
                Return
            End If
            ' The parent's business object GUID selects the mapping. For the first GUID, the
            ' parent's ID is the product and the variant is cleared. For the second GUID, the
            ' product comes from the parent's ProductVariant_Product_ID and the variant is the
            ' parent's ID. Any other parent leaves both at 0.
            Select Case bi.Parent.BusinessObject.GUID
                Case "c52594a8-78a0-48d2-b489-ab7290013dfa"
                    bi.Properties("Display_Product_ID").Value = bi.Parent.ID
                    bi.Properties("Display_ProductVariant_ID").Value = Nothing
                Case "1d825345-757b-4da8-8c50-751924548817"
                    bi.Properties("Display_Product_ID").Value = bi.Parent.Properties("ProductVariant_Product_ID").Value
                    bi.Properties("Display_ProductVariant_ID").Value = bi.Parent.ID
            End Select
        End Sub

    End Class

End Namespace

' Two business objects react to property changes to keep related fields consistent.
' ProductVariantAccount_Purchase copies an account's purchase currency into the price currency,
' and can mark itself as the variant's single main supplier inside one database transaction.
' ServicePersonnelCondition turns the currency and price fields' required and read-only states on
' or off from the special-price and synchronize flags.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Products

#Region "Product Types"


#End Region

#Region "Product Variant Suppliers"

Public Class ProductVariantAccount_Purchase
    Inherits BusinessSuiteBase

#Region "Business Properties"

    Protected Overrides Sub OnPropertyChanged(sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name

            Case "ProductVariantAccount_Account_ID"
                ' A result of zero leaves the current price currency as it is, so an account with
                ' no purchase currency never clears a chosen one.
                Dim Currency As Long = GetSQLValue("SELECT Account_Purchase_Currency_ID FROM terpAccounts WHERE Account_ID=" & CLng(sender.Value))
                If Currency <> 0 Then Properties("ProductVariantPrize_Purchase_Currency_ID").Value = Currency
        End Select

    End Sub

#End Region

    <CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub SelectMainSupplier()
        Dim ProductVariantID As Long = Properties("ProductVariantAccount_ProductVariant_ID").Value

        Dim DBS = Portal.CreateDBScript
        With DBS
            .AddBeginTransaction()
            .AddCommitAllTransactionsOnExecute()
            ' The flag is cleared on every supplier row of the variant before this object's save
            ' is queued below, so only this record ends up as the main supplier.
            .AddSQL("UPDATE terpProductsVariantsAccounts SET ProductVariantAccount_MainSupplier =0 WHERE ProductVariantAccount_ProductVariant_ID=" & ProductVariantID)
            Properties("ProductVariantAccount_MainSupplier").ManagedValue = True

            ' Active demand items for the variant are repointed to this supplier record within the
            ' same transaction.
            .AddSQL("UPDATE terpProductsVariantsDemandsItems SET ProductVariantDemandItem_ProductVariantAccount_ID =" & ID.ToString & " WHERE ProductVariantDemandItem_ProductVariant_ID=" & ProductVariantID & " AND ProductVariantDemandItem_Active = 1")
            SaveAndCloseToDBScript(DBS, False)

            .Execute()
        End With

    End Sub

    <CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub DeleteMainSupplier()
        ' Unlike SelectMainSupplier, this runs no SQL and leaves other rows and demand items
        ' unchanged.
        Properties("ProductVariantAccount_MainSupplier").ManagedValue = False
    End Sub

End Class

#End Region

#Region "Personnel Product Conditions"

Public Class ServicePersonnelCondition
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' A new record starts with the currency's required state matching the special-price flag.
        SetCurrencyRequiresValue()
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        SetReadOnlySpecialPrize()

    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
            Case "PersonnelProduct_UseSpecialPrize"
                SetCurrencyRequiresValue()
                ' Read-only states are reapplied on change only while visible, and on layout
                ' otherwise.
                If Visible Then SetReadOnlySpecialPrize()
            Case "PersonnelProduct_SynchronizePrizes"
                If Visible Then SetReadOnlySpecialPrize()
        End Select
    End Sub

    Private Sub SetCurrencyRequiresValue()
        Properties("PersonnelProduct_Currency_ID").RequiresValue = Properties("PersonnelProduct_UseSpecialPrize").ValueAsBoolean
    End Sub

    Private Sub SetReadOnlySpecialPrize()
        ' When the whole object is read-only, the field states are left untouched.
        If Not [ReadOnly] Then
            Dim HasSpecialPrize As Boolean = Properties("PersonnelProduct_UseSpecialPrize").ValueAsBoolean
            Dim SynchronizePrizes As Boolean = Properties("PersonnelProduct_SynchronizePrizes").ValueAsBoolean
            Properties("PersonnelProduct_Currency_ID").ReadOnly = Not HasSpecialPrize
            Properties("PersonnelProduct_SynchronizePrizes").ReadOnly = Not HasSpecialPrize
            Properties("PersonnelProduct_Prize01").ReadOnly = Not HasSpecialPrize
            ' Prizes 02 to 05 are editable only with special prices on and synchronizing off. For
            ' example, with both flags True this gives Not (True And False), which is True, so
            ' they stay read-only while Prize01 stays editable.
            Properties("PersonnelProduct_Prize02").ReadOnly = Not (HasSpecialPrize And Not SynchronizePrizes)
            Properties("PersonnelProduct_Prize03").ReadOnly = Not (HasSpecialPrize And Not SynchronizePrizes)
            Properties("PersonnelProduct_Prize04").ReadOnly = Not (HasSpecialPrize And Not SynchronizePrizes)
            Properties("PersonnelProduct_Prize05").ReadOnly = Not (HasSpecialPrize And Not SynchronizePrizes)
        End If
    End Sub
End Class


#End Region

End Namespace

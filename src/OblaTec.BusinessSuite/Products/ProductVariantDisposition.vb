' Prefills a new disposition from its parent and from the user's current company selection. A
' product parent puts its Product_ID into both the product and variant fields. A variant parent
' supplies its product, and its own ID goes into the runtime variant property.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.KnowledgeDesktopUtils
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports OblaTec.BW2Browser.Infos

Namespace Products

    Public Class ProductVariantDisposition
        Inherits BusinessSuiteBase

#Region "Methods"

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Existing dispositions (nonzero ID) are left untouched.
            If Me.ID = 0 Then
                If Me.Parent IsNot Nothing Then
                    If Me.Parent.Properties.Exists("Product_ID") Then
                        Me.Properties("ProductVariantDisposition_Product_ID").ManagedValue = Me.Parent.Properties("Product_ID").Value
                        Me.Properties("ProductVariantDisposition_ProductVariant_ID").ManagedValue = Me.Parent.Properties("Product_ID").Value
                    ElseIf Me.Parent.Properties.Exists("ProductVariant_ID") Then
                        Me.Properties("ProductVariantDisposition_Product_ID").ManagedValue = Me.Parent.Properties("ProductVariant_Product_ID").Value
                        Me.Properties("RuntimePV_ProductVariantDisposition_ProductVariant_ID").ManagedValue = Me.Parent.Properties("ProductVariant_ID").Value
                    End If
                End If

                ' The company and site are set only when the current-company selector cache is
                ' enabled. Otherwise both fields keep whatever OnCreate of the base class left in
                ' them.
                If CurrentCompanySelectorCache.Instance.Enabled Then
                    Dim cache As CurrentCompanySelectorCache = CurrentCompanySelectorCache.Instance
                    Dim currentCompany As Integer = cache.CurrentUserCompany
                    Dim currentCompanySite As Integer = cache.CurrentUserCompanySite

                    Me.Properties("ProductVariantDisposition_Company_ID").Value = currentCompany
                    Me.Properties("ProductVariantDisposition_CompanySite_ID").Value = currentCompanySite
                End If
            End If
        End Sub

#End Region


    End Class


End Namespace

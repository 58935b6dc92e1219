' When a new reference is created under a parent, the product link is filled in from that parent.
' A product parent sets both ProductReference_Product_ID and ProductReference_ProductVariant_ID to
' its Product_ID. A variant parent supplies its product ID, and its own ID goes into the runtime
' variant property instead.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Products

    Public Class ProductReference
        Inherits BusinessSuiteBase

#Region "Methods"

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Only new items (ID 0) are prefilled. Existing references keep their stored links.
            If Me.ID = 0 Then
                If Me.Parent IsNot Nothing Then
                    If Me.Parent.Properties.Exists("Product_ID") Then
                        Me.Properties("ProductReference_Product_ID").ManagedValue = Me.Parent.Properties("Product_ID").Value
                        Me.Properties("ProductReference_ProductVariant_ID").ManagedValue = Me.Parent.Properties("Product_ID").Value
                    ElseIf Me.Parent.Properties.Exists("ProductVariant_ID") Then
                        Me.Properties("ProductReference_Product_ID").ManagedValue = Me.Parent.Properties("ProductVariant_Product_ID").Value
                        Me.Properties("RuntimePV_ProductReference_ProductVariant_ID").ManagedValue = Me.Parent.Properties("ProductVariant_ID").Value
                    End If
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace

' Groups a product code, a variant code and a variant ID into one value, all set together by the
' constructor.
Namespace ImportExport
Friend Structure ProductVariantItem
    Public productCode As String
    Public variantCode As String
    Public variantId As Long

    Public Sub New(proCode As String, varCode As String, varId As Long)
        productCode = proCode
        variantCode = varCode
        variantId = varId
    End Sub
End Structure
End Namespace
